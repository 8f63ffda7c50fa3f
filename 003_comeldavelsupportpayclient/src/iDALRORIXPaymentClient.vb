    
''' <summary>
''' Each operation takes one request object and returns its response.
''' </summary>
Public Interface iDALRORIXPaymentClient


    Function retrieveTx(_request As DALRORIXRetrieveTxReq) As DALRORIXRetrieveTxResp


    Function payTx(_request As DALRORIXPayTxReq) As DALRORIXPayTxResp

    Function reversePayment(_request As DALRORIXReversePaymentReq) As DALRORIXReversePaymentResp
End Interface
