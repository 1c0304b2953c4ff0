Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.air_Bootloader.FM_One
        End Sub
    End Class
End Namespace
