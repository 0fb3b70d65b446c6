<%@ Control Inherits="Example.DefaultTemplate" %>
