<%@ Control Inherits="Example.TextBlock" %>
