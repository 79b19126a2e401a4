' Adapts a Windows Forms control to serve as a dialog parent: clWinformsParentForm holds one
' control and answers the handle, name and thread-marshalling queries of clFormWrapper from it.
' Its property reads return False, IntPtr.Zero or an empty string when no control was given.
Imports Microsoft.Data.SqlClient
Imports System.Security.AccessControl
Imports Microsoft.VisualBasic.FileIO
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Mail
Imports MimeKit

Public Module mdGlobals

#Region " Klassen "

    ''' <summary>
    ''' Base class for handling different Windows Forms dialog parent types.
    ''' </summary>

    Partial Public MustInherit Class clFormWrapper : Implements Windows.Forms.IWin32Window

#Region " Subclasses "

        ''' <summary>
        ''' Registered IWin32Window parent form.
        ''' </summary>
        Public Class clWinformsParentForm : Inherits clFormWrapper

            ''' <summary>
            ''' The wrapped control, set once by the constructor and read by every member.
            ''' </summary>
            Private moForm As Windows.Forms.Control

            Public Sub New(ByVal oForm As Windows.Forms.Control)
                moForm = oForm
            End Sub


            Public Overrides ReadOnly Property InvokeRequired As Boolean
                Get
                    ' The null-conditional yields Nothing for a missing control, which If turns
                    ' into False.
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


            Public Overrides Function Invoke(ByVal fn As Func(Of Object)) As Object
                ' Before the handle exists there is no thread to marshal onto, so fn runs directly
                ' on the caller's thread.
                If moForm.IsHandleCreated = True Then
                    Return CType(moForm, System.ComponentModel.ISynchronizeInvoke).InvokeIfRequired(fn)
                Else
                    Return fn.Invoke
                End If
            End Function


            Friend Overrides ReadOnly Property Control As Windows.Forms.Control
                Get
                    Return moForm
                End Get
            End Property


            Friend Overrides ReadOnly Property Form As Windows.Forms.Form
                Get
                    Try
                        ' Casting through Object makes this a runtime conversion: a non-Form
                        ' control throws InvalidCastException into the Catch, while a Nothing
                        ' control just returns Nothing.
                        Return CType(CType(moForm, Object), Windows.Forms.Form)
                    Catch
                        ' A ucCustomForm is not itself a Form, so the form hosting it is returned
                        ' instead.
                        If TypeOf moForm Is ucCustomForm Then
                            Return CType(CType(moForm, Object), ucCustomForm).ParentForm
                        End If

                        Return Nothing
                    End Try
                End Get
            End Property
        End Class

#End Region

    End Class

#End Region

End Module
