''' <summary>
''' Runs code that shows modal forms or message boxes, and closes each one as it opens.
''' </summary>
Public Module FormTestHelpers

    ''' <summary>
    ''' Runs action on this thread. Every visible form that opens meanwhile is passed to inspect
    ''' (which may click its buttons) and then closed. Returns the forms in the order they opened.
    ''' </summary>
    Public Function RunClosingForms(ByVal action As Action, Optional ByVal inspect As Action(Of Form) = Nothing) As List(Of Form)
        Dim seen As New List(Of Form)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f.Visible AndAlso Not seen.Contains(f) Then
                                       seen.Add(f)
                                       If inspect IsNot Nothing Then inspect(f)
                                       f.Close()
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>
    ''' Picks file in a Mono file dialog as a user would: types its folder, then its name, pressing
    ''' Open or Save after each (Mono starts in the last folder used, which may be gone). Does
    ''' nothing to a form that is not a file dialog.
    ''' </summary>
    Public Sub ChooseInFileDialog(ByVal d As Form, ByVal file As String)
        Dim name = d.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
        If name Is Nothing Then Return
        For Each s In {IO.Path.GetDirectoryName(file), file}
            name.Text = s
            d.Controls.OfType(Of Button).First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
        Next
    End Sub

End Module
