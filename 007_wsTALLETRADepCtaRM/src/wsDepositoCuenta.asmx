<%@ WebService Language="vb" Class="wsTALLETRADepCtaRM.wsDepositoCuenta" %>
