Option Strict Off
Option Explicit On
Imports System.IO.Ports
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form
#Region " windows form Designer generated code "
	
	
#End Region 'windows desinger
End Class
