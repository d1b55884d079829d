Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports Syncfusion.Grid.Windows
Imports Syncfusion.Windows.Forms

Partial Friend Class QDfMain
	Inherits com.sap.bi.et.QueryDesigner.QDfForm
	
End Class
