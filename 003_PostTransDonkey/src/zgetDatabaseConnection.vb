''' <summary>The install only creates and drops this; it holds no members.</summary>
Public Class zgetDatabaseConnection

End Class
