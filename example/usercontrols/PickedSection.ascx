<%@ Control Inherits="Example.PickedSection" %>
