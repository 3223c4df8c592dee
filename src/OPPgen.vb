Option Strict Off
Option Explicit On
''' <summary>
''' Main window, created and shown by Mftdi.Main_Renamed and held in Mftdi.fMainForm.
''' </summary>
Friend Class OPPgen
    Inherits System.Windows.Forms.Form
End Class
