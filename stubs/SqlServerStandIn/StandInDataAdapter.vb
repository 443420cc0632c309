' Stands in for System.Data.SqlClient.SqlDataAdapter: fills DataSets through the stand-in's commands.

Public Class StandInDataAdapter
    Inherits DbDataAdapter
End Class
