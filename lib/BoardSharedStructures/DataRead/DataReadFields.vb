Namespace Global.BoardSharedStructures

    ''' <summary>A field of a text protocol: its columns in the record and where it goes.</summary>
    <Serializable()>
    Public Class AsciiDataReadField
        Public Start As Short
        Public Width As Short
        Public DivideBy As Double
        Public Type As DBManagerDataReaderFieldTypeEnum
        Public Mode As DBManagerReadTypeEnum
        Public EntityIdx As Integer
        Public HyperCubeIdx As Integer
    End Class

    ''' <summary>A field of an SQL protocol: its table, column or expression and where it goes.</summary>
    <Serializable()>
    Public Class ODBCDataReadField
        Public Type As DBManagerDataReaderFieldTypeEnum
        Public Mode As DBManagerReadTypeEnum
        Public EntityIdx As Integer
        Public HyperCubeIdx As Integer
        Public SqlLib As String
        Public Sqltable As String
        Public Sqlfield As String
        Public SqlexpB As String
        Public RdbTblLeft As Integer
        Public RdbTblTop As Integer
        Public FlagSum As Byte
    End Class

    ''' <summary>A field of a ROLAP protocol, with the options only ROLAP keeps.</summary>
    <Serializable()>
    Public Class ROLAPDataReadField
        Inherits ODBCDataReadField

        Public FlagNoWhere As Byte
        Public MoreOpt As Byte
    End Class

    ''' <summary>An ETL formula placed on a cell of a protocol's preview grid.</summary>
    <Serializable()>
    Public Class ETLFormula
        Public Col As Integer
        Public Row As Integer
        Public Formula As String
    End Class

    ''' <summary>A join between two tables of an SQL protocol, stored with the protocol.</summary>
    <Serializable()>
    Public Class SqlJoin
    End Class

End Namespace
