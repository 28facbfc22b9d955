''' <summary>
''' Adds nothing to clsMssqlDAL; every member comes from the base class.
''' </summary>
Friend Class clsMssql2005Make
    Inherits clsMssqlDAL

End Class
