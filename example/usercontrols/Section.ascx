<%@ Control Inherits="Example.Section" %>
