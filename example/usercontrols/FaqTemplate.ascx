<%@ Control Inherits="Example.FaqTemplate" %>
