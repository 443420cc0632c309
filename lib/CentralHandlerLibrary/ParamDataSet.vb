''' <summary>
''' The parameter data set (table PARAM). Callers hold a row of it as ParamDataSet.PARAMRow.
''' </summary>
Public Class ParamDataSet
    Inherits DataSet

    Public Class PARAMRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
    End Class

End Class
