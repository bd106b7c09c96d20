<%@ Control Language="C#" Inherits="header" %>
<div class="header">eBioServer</div>
