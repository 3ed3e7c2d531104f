<%@ Page Language="VB" %>
<!DOCTYPE html>
<html>
<head><title>Alert</title><link href="/App_Themes/stylesheet-8000.css" type="text/css" rel="stylesheet" /></head>
<body><div class="paddingContainer"><%= HttpUtility.HtmlEncode(Session("AlertText")) %></div></body>
</html>
