''' <summary>
''' Queries marked "/*XQL*/" (reports with sums, mdReport) deliver their rows as a
''' clExtendedDataTable, which can take summary rows.
''' </summary>
Public Class clDataTransformer

    Public Const XQL_MARKER As String = "/*XQL*/"

    Public Shared Function IsXQL(strSQL As String) As Boolean
        Return MakeText(strSQL).Contains(XQL_MARKER)
    End Function

    Public Shared Function Workdata(oDataBlock As clDataBlock, oData As DataTable, strSQL As String) As clExtendedDataTable
        If TypeOf oData Is clExtendedDataTable Then Return DirectCast(oData, clExtendedDataTable)
        Dim oResult As New clExtendedDataTable
        oResult.Merge(oData)
        Return oResult
    End Function
End Class
