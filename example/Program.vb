''' <summary>
''' Hosts one TxtDate control in a plain form and runs it.
''' </summary>
Module Program

    Sub Main()
        Dim form As New System.Windows.Forms.Form()
        form.Text = "TxtDate"
        form.Controls.Add(New txtDate.TxtDate())
        System.Windows.Forms.Application.Run(form)
    End Sub

End Module
