Option Strict Off
Option Explicit On
Imports Xunit

''' <summary>
''' The start: Main_Renamed opens the main window.
''' </summary>
Public Class MainTests

    <Fact>
    Public Sub MainRenamedShowsANewOPPgenEachCall()
        Main_Renamed()
        Dim first As OPPgen = fMainForm
        Assert.True(first.Visible)
        Main_Renamed()
        Assert.NotSame(first, fMainForm)
        Assert.True(fMainForm.Visible)
        first.Close()
        fMainForm.Close()
    End Sub

End Class
