<%@ Page Inherits="IRWebParts.IRWebParts.getIRimg" %>
