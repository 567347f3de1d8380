<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMailPro.Copyright" %>
<div class="wm_copyright">Copyright &copy; WebMail</div>
