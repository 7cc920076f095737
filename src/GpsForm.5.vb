Option Strict Off
Option Explicit On
Imports System.Threading
Partial Public Class GpsForm
	Inherits System.Windows.Forms.Form
End Class
