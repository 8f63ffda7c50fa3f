    
''' <summary>
''' Requires three calls of any implementing client, each taking one request object and answering
''' with its own response type.
''' </summary>
Public Interface iUFSPaymentClient


    Function retrieveTx(_request As UFSRetrieveTxReq) As UFSRetrieveTxResp


    Function payTx(_request As UFSPayTxReq) As UFSPayTxResp

    Function reversePayment(_request As UFSReversePaymentReq) As UFSReversePaymentResp
End Interface
