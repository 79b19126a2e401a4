''' <summary>
''' A filtered list behind a grid that also tells how many entries it holds without its filter,
''' so the grid can show "n of m".
''' </summary>
Public Interface IBindingListViewEx
    ReadOnly Property UnfilteredCount As Integer
End Interface
