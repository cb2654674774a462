Namespace Exceptions
    ''' <summary>
    ''' Thrown when a database class cannot reach its database.
    ''' </summary>
    Public Class DatabaseException
        Inherits Exception
    End Class
End Namespace
