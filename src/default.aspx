<%@ Page Language="VB" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
  <link href="App_Themes/stylesheet-8000.css" type="text/css" rel="stylesheet" />
  <title>Privileged Accounts</title>
</head>
<body>
  <div class="title">Privileged Accounts</div>
  <a class="stLink2" href="add.aspx">Add Privileged Account</a>
</body>
</html>
