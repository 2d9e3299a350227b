<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MWCFVerCheck_Download
    Inherits System.ServiceProcess.ServiceBase

End Class
