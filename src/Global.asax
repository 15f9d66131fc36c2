<%@ Application Codebehind="Global.asax.vb" Inherits="iKnowledgeBase.Global_asax" Language="vb" %>
