Namespace WebbrowserInterop
''' <summary>
''' Declares no members; it carries no state or behavior.
''' </summary>
Friend Class MSHTMLComInterfaces

End Class

End Namespace
