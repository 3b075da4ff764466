''' <summary>
''' Signature for handlers that receive one print name string and return nothing.
''' </summary>
Public Delegate Sub ProcessNewPrintNameEventHandler(printName As String)
