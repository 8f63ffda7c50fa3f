<%@ WebService Language="vb" Class="Services.ProcesaTran" %>
