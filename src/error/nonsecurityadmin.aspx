<%@ Page Language="VB" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
  <link href="../App_Themes/stylesheet-8000.css" type="text/css" rel="stylesheet" />
  <title>Access Denied</title>
</head>
<body>
  <div class="title">Access Denied</div>
  You do not hold the security administrator role that this page needs. Ask a security administrator to grant it to you.
</body>
</html>
