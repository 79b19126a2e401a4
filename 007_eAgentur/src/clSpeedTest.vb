' Times one fixed grouped query through ExecLayer and reports the average time per run.
' RunTestReal builds the SQL once, runs it twice before measuring, resets TakenTime, runs it Loops
' times and divides; RunTest shows that average in a message box. The caller must assign ExecLayer
' before a run, because neither constructor sets it.
Option Explicit On
Imports eAgentur.clWebAsso

Public Class clSpeedTest
    Private moDataEngine As clDataEngine
    Public ExecLayer As clExecLayer
    Public Loops As Integer
    Public TakenTime As Integer
    Private mlStartTime As Integer
    Public Sub New(ByVal DataEngine As clDataEngine)
        moDataEngine = DataEngine
        Initialize()
    End Sub
    Public Sub New(ByVal DataBlock As clDataBlock)
        moDataEngine = moDataEngine
        Initialize()
    End Sub
    Public Sub RunTest()
        Dim lTakenTime = RunTestReal()

        MsgBox(_TF("Durchschnittliche Zeit: {0} ms", Format(lTakenTime, "0.00")))

    End Sub
    Public Function RunTestReal() As Integer

        Dim objSQL As New clSQLQuery(moDataEngine)
        objSQL.AddField("10000", , clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP)
        objSQL.MaxRecords = 10

        Dim SQL = objSQL.SQL

        ' These two runs happen before TakenTime is reset, so they are left out of the average.
        ExecLayer.Execute(SQL, True)
        ExecLayer.Execute(SQL, True)

        TakenTime = 0

        For L As Integer = 1 To Loops
            ExecLayer.Execute(SQL, True)
        Next

        ' This is integer division: a TakenTime of 250 over 100 loops returns 2. If Loops is set
        ' to zero, this line throws.
        Return TakenTime \ Loops

    End Function
    Private Sub Initialize()
        Loops = 100
    End Sub
End Class
