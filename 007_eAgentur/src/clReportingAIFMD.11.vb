' Adds more report fields to the AIF detail rows, each tied to a questionnaire field ID by the
' FieldID attribute, and adds helpers that build an assumption XML element and check share class
' national codes and strategy types. Both validators return True at once when the
' SUPPRESS_AIFMD_VALIDATION debug flag is set.
Option Explicit On
Option Infer Off

Imports System.Xml.Linq

Partial Public Class clReportingAIFMD


    Partial Public Class clAIFMD_AIF_Details
        Inherits clRowObjectsBase

        <FieldID("Q4107")>
        Public Property F296_Ranking As Integer?

        <FieldID("Q4108")>
        Public Property F297_BorrowingSourceFlag As Boolean

        <FieldID("Q4109")>
        Public Property F298_LargestSourceName As String

        <FieldID("Q4110")>
        Public Property F299_LargestSourceLEI As String

        <FieldID("Q4111")>
        Public Property F300_LargestSourceBIC As String

        <FieldID("Q4112")>
        Public Property F301_ReceivedLevAmount As Decimal?

        ''' <summary>
        ''' The element names depend on the recipient. "ESMA_GB" gets FCAFieldReference and
        ''' AssumptionDetails, and any other recipient gets QuestionNumber and
        ''' AssumptionDescription.
        ''' </summary>
        Public Function GetAssumption(strRecipient As String) As XElement
            Select Case strRecipient
                Case "ESMA_GB"
                    Return New XElement("Assumption",
                        New XElement("FCAFieldReference", F014_QuestionNumber.ToString),
                        New XElement("AssumptionDetails", F015_AssumptionDesc)
                        )

                Case Else
                    Return New XElement("Assumption",
                        New XElement("QuestionNumber", F014_QuestionNumber.ToString),
                        New XElement("AssumptionDescription", F015_AssumptionDesc)
                        )
            End Select
        End Function

        Public Shared Function IsShareClassNationalCodeValid(strNationalCode As String, bAIFShareClass As Boolean) As Boolean
            If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION", False) Then Return True

            ' An empty national code is always accepted. A non-empty code is valid only when the
            ' row is flagged as an AIF share class.
            If IsEmpty(strNationalCode) Then Return True
            Return bAIFShareClass
        End Function


        Public Shared Function IsStrategyTypeValid(strCode As String, strFieldID As String, arrDetails As clAIFMD_AIF_Details()) As Boolean
            If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION", False) Then Return True

            Select Case strCode
                Case "MULT_HFND"
                    ' A multi-strategy code passes only if at least two rows hold a different
                    ' value in the given field. For example, rows holding MULT_HFND, X and Y count
                    ' 2 and pass, while rows holding MULT_HFND and X count 1 and fail.
                    ' FillRowFromProperties runs first so GetFieldData reads the current property
                    ' values.
                    Return arrDetails.Count(Function(oDetail As clAIFMD_AIF_Details)
                                                oDetail.FillRowFromProperties()
                                                Return oDetail.GetFieldData(strFieldID, Nothing).ValueString <> "MULT_HFND"
                                            End Function) >= 2

                Case "MULT_PEQF"
                    Return arrDetails.Count(Function(oDetail As clAIFMD_AIF_Details)
                                                oDetail.FillRowFromProperties()
                                                Return oDetail.GetFieldData(strFieldID, Nothing).ValueString <> "MULT_PEQF"
                                            End Function) >= 2

                ' Other codes need no cross-row check.
                Case Else
                    Return True
            End Select
        End Function


    End Class


End Class
