''' <summary>
''' Declares seven completion-event delegates, one for each asynchronous internet bank operation, in
''' the event-based pattern of wsdl-generated clients. Each takes the sender and an event-args type
''' specific to its operation. A handler written for one operation therefore does not fit another
''' operation's delegate.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")>
Public Delegate Sub AcknowledgePostboxMessagesCompletedEventHandler(ByVal sender As Object, ByVal e As AcknowledgePostboxMessagesCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")>
Public Delegate Sub ChangePasswordCompletedEventHandler(ByVal sender As Object, ByVal e As ChangePasswordCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")>
Public Delegate Sub GetAccountMovementsCompletedEventHandler(ByVal sender As Object, ByVal e As GetAccountMovementsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")>
Public Delegate Sub GetMessagesFromPostboxCompletedEventHandler(ByVal sender As Object, ByVal e As GetMessagesFromPostboxCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")>
Public Delegate Sub GetPaymentOrderStatusCompletedEventHandler(ByVal sender As Object, ByVal e As GetPaymentOrderStatusCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")>
Public Delegate Sub ImportBatchPaymentOrderCompletedEventHandler(ByVal sender As Object, ByVal e As ImportBatchPaymentOrderCompletedEventArgs)

''' <summary>
''' ImportSinglePaymentOrders and ImportBatchPaymentOrder have separate delegates and args types
''' although their shape is otherwise the same.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")>
Public Delegate Sub ImportSinglePaymentOrdersCompletedEventHandler(ByVal sender As Object, ByVal e As ImportSinglePaymentOrdersCompletedEventArgs)
