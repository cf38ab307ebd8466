' Sets 单价 to zero on every newly added row.
Imports System.Math
Imports Foxtable
Imports Foxtable.Command
Imports System.Reflection

Partial Public Module UserCode
   Public Sub DataRowAdding(ByVal e As Foxtable.DataRowEventArgs)
       e.DataRow("单价") = 0
   End Sub
End Module
