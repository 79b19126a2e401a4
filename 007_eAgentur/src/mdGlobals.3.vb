' Adapts a WinForms control to the clFormWrapper abstraction, so callers can check its handle
' state, marshal delegates onto its thread and find its owning form. The properties return a
' neutral default when no control is wrapped. Invoke runs the delegate directly until a handle
' exists. Form resolves a Form or, failing that, a ucCustomForm's parent form.
Imports System.ComponentModel
Imports System.IdentityModel.Tokens.Jwt
Imports System.Reflection
Imports System.Security.Claims
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports eAgenturMeldewesen.mimevel.xSpa
Imports OutputPro

Partial Public Module mdGlobals


    Partial Public MustInherit Class clFormWrapper
        Implements IWin32Window
        Public Class clWinformsParentForm
            Inherits clFormWrapper

            Public Sub New(oForm As Control)
                Me.moForm = oForm
            End Sub
            Private ReadOnly moForm As System.Windows.Forms.Control
            ''' <summary>
            ''' This and the next three properties return False, IntPtr.Zero or an empty string when
            ''' the wrapped control is Nothing, instead of throwing.
            ''' </summary>
            Public Overrides ReadOnly Property InvokeRequired As Boolean
                Get
                    Return If(moForm?.InvokeRequired, False)
                End Get
            End Property
            Public Overrides ReadOnly Property IsHandleCreated As Boolean
                Get
                    Return If(moForm?.IsHandleCreated, False)
                End Get
            End Property
            Public Overrides ReadOnly Property Handle As IntPtr
                Get
                    Return If(moForm?.Handle, IntPtr.Zero)
                End Get
            End Property
            Public Overrides ReadOnly Property Name As String
                Get
                    Return If(moForm?.Name, String.Empty)
                End Get
            End Property
            Public Overrides Function Invoke(value As System.Func(Of Object)) As Object
                ' Before the handle is created, the delegate runs on the calling thread. Unlike
                ' the properties, this requires a non-null control.
                If moForm.IsHandleCreated Then

                    Return moForm.InvokeIfRequired(value)
                Else
                    Return value.Invoke
                End If
            End Function

            Friend Overrides ReadOnly Property Control As Control
                Get
                    Return moForm
                End Get
            End Property
            Friend Overrides ReadOnly Property Form As Form
                Get
                    Try
                        ' CType throws when the control is not a Form, for example a user control.
                        ' The catch then tries the ucCustomForm route.
                        Return CType(moForm, Form)
                    Catch ex As Exception
                        Dim _Form = TryCast(moForm, ucCustomForm)
                        If _Form IsNot Nothing Then
                            Return _Form.ParentForm
                        Else
                            Return Nothing
                        End If
                    End Try

                End Get
            End Property
        End Class

    End Class

End Module
