Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Makes MainPanel the startup window, whose Load handler reads the lights and connects to
        ''' the simulator.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.AFLT_SimObjects_.MainPanel
        End Sub

    End Class

End Namespace
