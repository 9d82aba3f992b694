Partial Public Class CoreAnalysisForm
    Inherits MessageDialog

    Private WithEvents cList As GridControl
    Private WithEvents cSell As GraphicalLabelControl
End Class
