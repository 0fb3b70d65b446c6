<%@ Control Inherits="Example.ImageBlock" %>
