<%@ Page Language="VB" %>
<!DOCTYPE html>
<html>
<head><title>Access Denied</title><link href="/App_Themes/stylesheet-8000.css" type="text/css" rel="stylesheet" /></head>
<body><div class="paddingContainer"><div class="title">Access Denied</div>
You do not hold the security administrator role that this page needs.</div></body>
</html>
