' Stand-in for ComponentOne's C1SizerLight (C1.Win.C1Sizer), which no registry serves: a form
' given to SetAutoResize keeps its controls' proportions when it is resized.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace C1.Win.C1Sizer

    Public Class C1SizerLight
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly mBounds As New Dictionary(Of Control, Rectangle)
        Private mClientSize As Size

        Public Sub New(ByVal Container As IContainer)
            Container.Add(Me)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ' The layout is taken when the form loads, after the designer has placed the controls.
        Public Sub SetAutoResize(ByVal Form As Form, ByVal Value As Boolean)
            RemoveHandler Form.Load, AddressOf Form_Load
            RemoveHandler Form.Resize, AddressOf Form_Resize
            If Value Then
                AddHandler Form.Load, AddressOf Form_Load
                AddHandler Form.Resize, AddressOf Form_Resize
            End If
        End Sub

        Private Sub Form_Load(ByVal sender As Object, ByVal e As EventArgs)
            Dim form As Form = CType(sender, Form)
            mClientSize = form.ClientSize
            mBounds.Clear()
            Remember(form)
        End Sub

        ' Docked controls follow their dock; panels' children are scaled too.
        Private Sub Remember(ByVal Parent As Control)
            For Each child As Control In Parent.Controls
                If child.Dock = DockStyle.None Then mBounds(child) = child.Bounds
                If TypeOf child Is Panel Then Remember(child)
            Next
        End Sub

        Private Sub Form_Resize(ByVal sender As Object, ByVal e As EventArgs)
            Dim size As Size = CType(sender, Form).ClientSize
            If mClientSize.Width = 0 OrElse mClientSize.Height = 0 OrElse size.Width = 0 OrElse size.Height = 0 Then Exit Sub
            Dim x As Double = size.Width / mClientSize.Width, y As Double = size.Height / mClientSize.Height
            For Each pair As KeyValuePair(Of Control, Rectangle) In mBounds
                Dim b As Rectangle = pair.Value
                pair.Key.Bounds = New Rectangle(CInt(b.X * x), CInt(b.Y * y), CInt(b.Width * x), CInt(b.Height * y))
            Next
        End Sub
    End Class

End Namespace
