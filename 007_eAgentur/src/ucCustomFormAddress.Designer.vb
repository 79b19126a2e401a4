Partial Class ucCustomFormAddress
    Inherits ucAddress

End Class
