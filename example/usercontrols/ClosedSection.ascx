<%@ Control Inherits="Example.ClosedSection" %>
