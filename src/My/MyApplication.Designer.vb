Option Strict On
Option Explicit On


Namespace My
    
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Runs Main_Renamed on start and takes the window it opens as the main form, so the
        ''' program lives until that window is closed.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Global.OPPserialNR.Mftdi.Main_Renamed()
            Me.MainForm = Global.OPPserialNR.Mftdi.fMainForm
        End Sub
    End Class
End Namespace
