Namespace Global.BoardUtilities

    ''' <summary>
    ''' Marks an entry point that a cluster master does not pass on to its slaves (database image
    ''' transport, licence queries): the call is served by the receiving server alone.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class BoardMasterIgnoreMethod
        Inherits Attribute
    End Class

End Namespace
