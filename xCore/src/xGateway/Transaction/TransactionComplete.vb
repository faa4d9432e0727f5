' Delegate type for a handler that receives a transaction's Request together with its Response.
Namespace xCore.xGateway.Transaction
    Public Delegate Sub OnTransactionComplete(ByVal Request As Request, ByVal Response As Response)
End Namespace
