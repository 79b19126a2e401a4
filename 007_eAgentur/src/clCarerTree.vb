''' <summary>
''' Holds a dictionary of clProvision nodes keyed by a string number, filled by BuildTree through
''' clSollProv.FillSollProvTree and read back through the default indexer. CalcTimeStamp sums the
''' row counts of four provision-related lists, so its result changes whenever any of those counts
''' changes.
''' </summary>
Public Class clCarerTree
    Inherits clManagedClass

    Public Tree As Dictionary(Of String, clProvision)

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        Tree = New Dictionary(Of String, clProvision)
    End Sub

    ''' <summary>
    ''' Default property, so callers can write tree(strBeNr); unlike the dictionary's own indexer it
    ''' returns Nothing rather than throwing for a missing key.
    ''' </summary>
    Default Public ReadOnly Property CarerNode(ByVal strBeNr As String) As clProvision
        Get

            If Tree.ContainsKey(strBeNr) Then
                Return Tree(strBeNr)
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public Function CalcTimeStamp() As Integer
        CalcTimeStamp = 0

        Dim lngCount As Integer

        ' lngCount is read after each call and added to the total, so despite the name the result
        ' is a sum of counts, e.g. 3 + 0 + 5 + 2 gives 10.
        Call DataBlock.GetDataEngine().GetList(DataBlock, New String() {"50000"}, Nothing, "",
                            1, True, False, Nothing, Nothing, Nothing, lngCount)            'Provisionierte Parameter
        CalcTimeStamp += lngCount
        Call DataBlock.GetDataEngine().GetList(DataBlock, New String() {"31000"}, Nothing, "",
                            1, True, False, Nothing, Nothing, Nothing, lngCount)            'Provisionierte Triggerkunden
        CalcTimeStamp += lngCount
        Call DataBlock.GetDataEngine().GetList(DataBlock, New String() {"36000"}, Nothing, "",
                            1, True, False, Nothing, Nothing, Nothing, lngCount)            'Provisionierte Bestände
        CalcTimeStamp += lngCount
        Call DataBlock.GetDataEngine().GetList(DataBlock, New String() {"38000"}, Nothing, "",
                            1, True, False, Nothing, Nothing, Nothing, lngCount)            'Provisionierte Bestände
        CalcTimeStamp += lngCount

    End Function

    Public Sub BuildTree(ByVal DataBlock As clDataBlock, ByVal oProgress As clProgressCallback, ByVal strProvision As String, ByVal strProduct As String, ByVal strTarif As String, ByVal dDate As Date)
        ' Fills Tree using the DataBlock argument, not the one given to the constructor; note that
        ' dDate is passed before product and tariff here.
        clSollProv.FillSollProvTree(DataBlock, oProgress, Tree, strProvision, dDate, strProduct, strTarif)
    End Sub

End Class
