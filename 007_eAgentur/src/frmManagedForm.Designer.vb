Partial Class frmManagedForm
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(Disposing As Boolean)
        If Disposing AndAlso Not mbUnregistered AndAlso Not InDesignMode Then
            ' Muss unbedingt aufgerufen werden, da dac objRegisteredForms(strControlName) bei
            ' jedem Aufruf von Me.Unload, aber nicht von Me.Dispose() aufgerufen wird!
            mdForm.UnregisterForm(Me)
            mbUnregistered = True
        End If

        Try
            ' im Standalone-Modus wird bei schließen des mainform MDForms der Speicher freigegeben
            ' hier erfolgt ein unload aller geöffneten Forms wie wir es beim MDIChild vorfinden
            If Me Is mdGlobals.MainForm Then
                For Each subform In (From x In Application.OpenForms.OfType(Of Form)()
                                     Where x.ParentForm Is Nothing AndAlso x IsNot Me
                                     Select x).ToArray
                    Try
                        subform.Close()
                    Catch
                    End Try
                Next
            End If

            MyBase.Dispose(Disposing)
        Catch
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Text = " "
        Me.Icon = mimevel.res.Instances.Icon("form_default_icon")
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    End Sub

End Class
