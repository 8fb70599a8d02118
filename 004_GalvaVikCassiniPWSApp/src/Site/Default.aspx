<%@ Page Language="C#" %>
<html><body><h1>Personal Web Server</h1><p>It is <%= DateTime.Now %>.</p></body></html>
