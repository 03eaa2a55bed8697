<%@ Page Language="C#" %>
<%@ Register TagPrefix="rb" Namespace="SELTANIA.RBarcode" Assembly="SELTANIARBarcode" %>
<html>
<body>
  <p>EAN-13:
    <rb:Rbarcode1DWeb ID="Ean13" runat="server" BarType="EAN13" Code="590123412345"
      LocalImageDirectory="images" ImageHTMLPrefix="images/" /></p>
  <p>Code 128:
    <rb:Rbarcode1DWeb ID="Code128" runat="server" BarType="CODE128" Code="Hello 128"
      LocalImageDirectory="images" ImageHTMLPrefix="images/" /></p>
</body>
</html>
