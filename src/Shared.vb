''' <summary>
''' Signature for a handler that receives one new piece of text.
''' </summary>
Friend Delegate Sub TextCallback(ByVal NewText As String)
