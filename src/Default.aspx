<%@ Page Language="vb" %>
<!DOCTYPE html>
<html>
<head><title>tmAct</title></head>
<body>
    <p><%: Session("login_UserName") %> (<%: Session("login_UnitName") %>)</p>
</body>
</html>
