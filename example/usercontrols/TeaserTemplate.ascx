<%@ Control Inherits="Example.TeaserTemplate" %>
