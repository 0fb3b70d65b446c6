<%@ Control Inherits="Example.Banner" %>
