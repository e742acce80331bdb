' Extends the standard collection editor so its dialog shows the property grid's help pane, which
' makes Description attributes visible. When the form is first shown, it walks the form's control
' tree, switches HelpVisible on for each PropertyGrid it finds, and then detaches its handler.
Imports System.Windows.Forms
Imports System.ComponentModel.Design

Public Class DescriptiveCollectionEditor
    Inherits CollectionEditor

    Public Sub New(tType As Type)
        MyBase.New(tType)
    End Sub

    Protected Overrides Function CreateCollectionForm() As CollectionEditor.CollectionForm
        Dim form As CollectionEditor.CollectionForm = MyBase.CreateCollectionForm()
        AddHandler form.Shown, AddressOf CollectionForm_Shown
        Return form
    End Function

    Private Sub CollectionForm_Shown(sender As Object, e As EventArgs)
        Dim ctrl As Control = TryCast(sender, Control)
        If ctrl IsNot Nothing Then
            ShowDescription(ctrl)
        End If

        ' Detaching makes the walk run once per form instance.
        Dim form As CollectionEditor.CollectionForm = TryCast(sender, CollectionEditor.CollectionForm)
        If form IsNot Nothing Then
            RemoveHandler form.Shown, AddressOf CollectionForm_Shown
        End If
    End Sub

    Private Sub ShowDescription(cControl As Control)
        If TypeOf cControl Is PropertyGrid Then
            DirectCast(cControl, PropertyGrid).HelpVisible = True
        End If

        For Each cSubControl As Control In cControl.Controls
            ShowDescription(cSubControl)
        Next
    End Sub

End Class
