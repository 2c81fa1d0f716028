<%-- Stand-in for the larger program's sign-in page: it asks for a HoCode, no password. --%>
<%@ Page Language="C#" AutoEventWireup="false" Inherits="SignIn" %>
<!DOCTYPE html>
<html>
<head><title>Sign in (stand-in)</title></head>
<body>
    <form method="post">
        HoCode <input type="text" name="HoCode" />
        <input type="submit" value="Sign in" />
    </form>
</body>
</html>
