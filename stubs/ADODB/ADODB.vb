'+---------------------------------------------------------------------------
'| Stand-in for ADO (ADODB), a COM library that can't be had here. Only the
'| members that src/ and its callers use; the work is handed to Npgsql and so
'| to PostgreSQL. A Recordset holds every row of its query.
'+---------------------------------------------------------------------------
Imports Npgsql

Public Enum CommandTypeEnum
    adCmdText = 1
End Enum

Public Enum DataTypeEnum
    adVarChar = 200
    adLongVarBinary = 205
End Enum

Public Enum ParameterDirectionEnum
    adParamInput = 1
End Enum

Public Class Connection
    Private mCnx As NpgsqlConnection

    ''' <summary>Opens the connection; ConnectionString is an Npgsql connection string.</summary>
    Public Sub Open(ByVal ConnectionString As String)
        mCnx = New NpgsqlConnection(ConnectionString)
        mCnx.Open()
    End Sub

    Public Sub Close()
        mCnx.Close()
    End Sub

    ''' <summary>Runs CommandText and gives back its rows (none for UPDATE, INSERT or DELETE).</summary>
    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
        Using lCmd As New NpgsqlCommand(CommandText)
            Return Executa(lCmd, RecordsAffected)
        End Using
    End Function

    Friend Function Executa(ByVal pCmd As NpgsqlCommand, ByRef pRecordsAffected As Object) As Recordset
        pCmd.Connection = mCnx
        Using lLeitor = pCmd.ExecuteReader()
            Executa = New Recordset(lLeitor)
            pRecordsAffected = lLeitor.RecordsAffected
        End Using
    End Function
End Class

Public Class Recordset
    Private ReadOnly mColunas As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mLinhas As New List(Of Object())
    Private mPosicao As Integer

    Friend Sub New(ByVal pLeitor As NpgsqlDataReader)
        For lCol = 0 To pLeitor.FieldCount - 1
            mColunas(pLeitor.GetName(lCol)) = lCol
        Next
        Do While pLeitor.Read()
            Dim lValores(pLeitor.FieldCount - 1) As Object
            pLeitor.GetValues(lValores)
            mLinhas.Add(lValores)
        Loop
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            EOF = mPosicao >= mLinhas.Count
        End Get
    End Property

    Public Sub MoveNext()
        mPosicao += 1
    End Sub

    ''' <summary>The field of the current row by name, without regard to case.</summary>
    Default Public ReadOnly Property Item(ByVal Index As String) As Field
        Get
            Item = New Field(mLinhas(mPosicao)(mColunas(Index)))
        End Get
    End Property
End Class

Public Class Field
    ''' <summary>The column's value; DBNull for NULL.</summary>
    Public ReadOnly Property Value() As Object

    Friend Sub New(ByVal pValor As Object)
        Value = pValor
    End Sub
End Class

Public Class Command
    Public Property CommandText() As String = ""
    Public Property CommandType() As CommandTypeEnum = CommandTypeEnum.adCmdText
    Public Property ActiveConnection() As Connection
    Public ReadOnly Property Parameters() As New Parameters

    ''' <summary>A new input parameter; Npgsql takes its type from the value.</summary>
    Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, ByVal Size As Integer) As Parameter
        CreateParameter = New Parameter
    End Function

    ''' <summary>Runs CommandText, binding each ? outside a literal, in order, to the appended parameters.</summary>
    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Parameters As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
        Dim lSql As New Text.StringBuilder, lNroPrm As Integer, lEmLiteral As Boolean

        For Each lCar In CommandText
            If lCar = "'"c Then lEmLiteral = Not lEmLiteral
            If lCar = "?"c AndAlso Not lEmLiteral Then
                lNroPrm += 1
                lSql.Append("$"c).Append(lNroPrm)
            Else
                lSql.Append(lCar)
            End If
        Next
        Using lCmd As New NpgsqlCommand(lSql.ToString())
            For Each lPrm In Me.Parameters
                lCmd.Parameters.Add(New NpgsqlParameter With {.Value = If(lPrm.Value, DBNull.Value)})
            Next
            Return ActiveConnection.Executa(lCmd, RecordsAffected)
        End Using
    End Function
End Class

Public Class Parameters
    Inherits List(Of Parameter)

    Public Sub Append(ByVal pParametro As Parameter)
        Add(pParametro)
    End Sub
End Class

Public Class Parameter
    Public Property Value() As Object

    ''' <summary>Appends the bytes of pDados to the value.</summary>
    Public Sub AppendChunk(ByVal pDados As Byte())
        If TypeOf Value Is Byte() Then
            Value = CType(Value, Byte()).Concat(pDados).ToArray()
        Else
            Value = pDados
        End If
    End Sub
End Class
