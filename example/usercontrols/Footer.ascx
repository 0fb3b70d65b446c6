<%@ Control Inherits="Example.Footer" %>
