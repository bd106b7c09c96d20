<%@ Application Language="C#" ClassName="eBioServerApplication" Inherits="ASP.global_asax" %>
