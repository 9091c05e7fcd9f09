Imports System.Reflection
Imports System.Threading

''' <summary> Opens a dialog as the host does (Editar, modal) on an STA thread, runs the test's steps on it, and
''' answers message boxes and file dialogs from a queue of answers ("Yes", "No", "Cancel", "OK" or a file path).
''' </summary>
Public Class UiHarness
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Messages As New List(Of String)
    Public Result As SdkResult

    ''' <summary> Runs editar (which shows the form modally), then steps on the open form, then closes it.
    ''' </summary>
    Public Sub Run(Of T As Form)(ByVal editar As Func(Of SdkResult), ByVal steps As Action(Of T))
        Dim oErro As Exception = Nothing
        Dim oThread As New Thread(
            Sub()
                Dim bStarted As Boolean = False
                Dim oTimer As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler oTimer.Tick,
                    Sub()
                        If AnswerDialogs() Then Return
                        Dim oForm As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                        If bStarted OrElse oForm Is Nothing OrElse Not oForm.Visible Then Return
                        bStarted = True
                        Try
                            steps(oForm)
                        Catch ex As Exception
                            oErro = ex
                        End Try
                        oForm.Close()
                    End Sub
                oTimer.Start()
                Try
                    Result = editar()
                Catch ex As Exception
                    oErro = ex
                End Try
                oTimer.Stop()
                For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    oForm.Close()
                Next
            End Sub)
        oThread.SetApartmentState(ApartmentState.STA)
        oThread.Start()
        If Not oThread.Join(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("The dialog did not close.")
        If oErro IsNot Nothing Then Throw New Exception(oErro.Message, oErro)
    End Sub

    ''' <summary> Answers an open message box or file dialog; True when one was open.
    ''' </summary>
    Private Function AnswerDialogs() As Boolean
        For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If oForm.GetType().Name = "MessageBoxForm" AndAlso oForm.Visible Then
                Messages.Add(CStr(oForm.GetType().GetProperty("UIAMessage", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oForm)))
                Dim sAnswer As String = If(Answers.Count > 0 AndAlso Not Answers.Peek().Contains(IO.Path.DirectorySeparatorChar), Answers.Dequeue(), "")
                Dim oButtons = oForm.Controls.OfType(Of Button)().ToList()
                Dim oButton = If(oButtons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = sAnswer), oButtons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = "No"))
                If oButton Is Nothing Then oButton = oButtons.First()
                oButton.PerformClick()
                Return True
            End If
            Dim oNome As ComboBox = oForm.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)().Concat({c})).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If oNome IsNot Nothing AndAlso oForm.Visible AndAlso oForm.GetType().Namespace = "System.Windows.Forms" Then
                Dim sPath As String = If(Answers.Count > 0, Answers.Dequeue(), "")
                Dim oBotoes = oForm.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)().Concat({c})).OfType(Of Button)().ToList()
                If sPath = "" Then
                    oBotoes.First(Function(b) b.Text.Replace("&", "") = "Cancel").PerformClick()
                Else
                    oNome.Text = sPath
                    oBotoes.First(Function(b) b.Text.Replace("&", "") = "Open" OrElse b.Text.Replace("&", "") = "Save").PerformClick()
                End If
                Return True
            End If
        Next
        Return False
    End Function
End Class
