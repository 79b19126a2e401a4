' Defines contracts for custom form controls. The base control exposes its data object, type name,
' control name and focus. Separate interfaces add validation, clearing, a designer for a
' DesignSurface and saving of related data, so a control takes on each capability only by
' implementing that interface.
Imports System.ComponentModel.Design

Public Interface ICustomFormControl


    ReadOnly Property Extension As clCustomFormControlExtension
    ''' <summary>
    ''' Objekt als Datengrundlage des Steuerelements
    ''' </summary>
    Property Data As Object

    ''' <summary>
    ''' Typname des Steuerelements
    ''' </summary>
    ReadOnly Property TypeName As String

    Property ControlName As String
    Sub SetFocus()


End Interface

Public Interface ICustomFormValidatingControl

    Sub Validate()
    Property ValidatorType As clControlValidatorType
    Property ValidatorRegEx As String
    Property ValidatorErrorMessage As String
    Function GetValidationError() As String
    ReadOnly Property ValidationErrorPreventsSave As enOnOffDefault

End Interface

Public Interface ICustomFormControlClearable
    Sub Clear()
End Interface

Public Interface ICustomFormControlDesignerProvider
    Function GetDesigner(ByVal designSurface As DesignSurface) As IDesigner
End Interface

Public Interface ICustomFormRelatedSavable
    ''' <summary>
    ''' oSaveSession defaults to Nothing when omitted.
    ''' </summary>
    Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
End Interface
