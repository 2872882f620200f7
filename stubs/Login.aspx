<%-- Stand-in for the program's sign-in page: the Login class in stubs/Login.vb does the work. --%>
<%@ Page Inherits="Login" %>
