' Stand-in for the maker's property grid editors (Valtatia.PropertyGridEditors), which can't be had
' here: a small working replacement with only the members that the program uses.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Design

Namespace PropertyGridEditors

    ''' <summary>
    ''' Opens a dialog that shows the connection string's parts in a property grid; OK returns the
    ''' edited string, Cancel the one it was given.
    ''' </summary>
    Public Class ConnectionStringEditor
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
            Dim scsbBuilder As New SqlConnectionStringBuilder
            Try
                scsbBuilder.ConnectionString = If(CStr(value), String.Empty)
            Catch ex As ArgumentException
                ' An unreadable string starts the dialog empty.
            End Try

            Using frmEdit As New Form With {.Text = "Connection String", .Width = 420, .Height = 480,
                                             .StartPosition = FormStartPosition.CenterParent}
                Dim pgGrid As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = scsbBuilder}
                Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34,
                                                            .FlowDirection = FlowDirection.RightToLeft}
                Dim butCancel As New Button With {.Text = "&Cancel", .DialogResult = DialogResult.Cancel}
                Dim butOk As New Button With {.Text = "&OK", .DialogResult = DialogResult.OK}
                pnlButtons.Controls.AddRange({butCancel, butOk})
                frmEdit.Controls.Add(pgGrid)
                frmEdit.Controls.Add(pnlButtons)
                frmEdit.AcceptButton = butOk
                frmEdit.CancelButton = butCancel

                If frmEdit.ShowDialog() = DialogResult.OK Then Return scsbBuilder.ConnectionString
            End Using
            Return value
        End Function
    End Class

End Namespace
