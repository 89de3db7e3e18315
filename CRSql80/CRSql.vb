''' <summary>
''' Translates the SQL that the components build into the text the database runs. Markers:
''' $[text] becomes the literal 'text' with each ' doubled, %number becomes the number; everything
''' else is copied as it is.
''' </summary>
Public Class CRSql
    Private mSqlGerado As String = ""
    Private mMsgErro As String = ""
    '   Classe e esquema do banco, informados pelo componente
    Public Property CR_DBClasse() As Short
    Public Property CR_DBEsquema() As String = ""
    '   SQL resultante da última tradução
    Public ReadOnly Property CR_SQLGerado() As String
        Get
            CR_SQLGerado = mSqlGerado
        End Get
    End Property
    '   Motivo da falha da última tradução
    Public ReadOnly Property CR_MsgErro() As String
        Get
            CR_MsgErro = mMsgErro
        End Get
    End Property

    ''' <summary>
    ''' Translates pSql into CR_SQLGerado. Returns False, with CR_MsgErro saying why and
    ''' CR_SQLGerado holding pSql, when a $[ is never closed. The Boolean argument changes nothing.
    ''' </summary>
    Public Function CR_Traduz(ByVal pSql As String, ByVal pNaoUsado As Boolean) As Boolean
        Dim lSql As New Text.StringBuilder
        Dim lPos As Integer, lFim As Integer, lNum As Integer

        mMsgErro = ""
        Do While lPos < pSql.Length
            If pSql(lPos) = "$"c AndAlso lPos + 1 < pSql.Length AndAlso pSql(lPos + 1) = "["c Then
                lFim = pSql.IndexOf("]"c, lPos + 2)
                If lFim < 0 Then
                    mMsgErro = "Literal iniciado com $[ na posição " & (lPos + 1) & " não foi fechado com ]"
                    mSqlGerado = pSql
                    Return False
                End If
                lSql.Append("'").Append(pSql.Substring(lPos + 2, lFim - lPos - 2).Replace("'", "''")).Append("'")
                lPos = lFim + 1
            ElseIf pSql(lPos) = "%"c Then
                lNum = lPos + 1
                If lNum < pSql.Length AndAlso pSql(lNum) = "-"c Then lNum += 1
                Do While lNum < pSql.Length AndAlso Char.IsDigit(pSql(lNum))
                    lNum += 1
                Loop
                If Char.IsDigit(pSql(lNum - 1)) Then
                    lSql.Append(pSql.Substring(lPos + 1, lNum - lPos - 1))
                    lPos = lNum
                Else
                    lSql.Append("%"c)
                    lPos += 1
                End If
            Else
                lSql.Append(pSql(lPos))
                lPos += 1
            End If
        Loop
        mSqlGerado = lSql.ToString()
        Return True
    End Function
End Class
