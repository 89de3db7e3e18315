''' <summary>
''' Shows the components' errors on standard error, one line each, with the number and where it
''' happened. No message box: the library runs in processes without a screen.
''' </summary>
Public Class CRGerenciadorDeErros
    '   Mensagens do produto, por número
    Private Shared ReadOnly mMensagens As New Dictionary(Of Integer, String) From {
        {45, "O modo de gravação não confere com o registro: inclusão de empresa já existente ou alteração de empresa inexistente"},
        {557, "Código da empresa não informado"},
        {834, "Logotipo maior que 64000 bytes"},
        {1002, "Conexão com o banco de dados não informada"},
        {1019, "Erro na tradução do comando SQL"},
        {1020, "Classe do banco de dados não informada"},
        {1036, "Caminho temporário não informado"}}

    ''' <summary>
    ''' Shows message pNumero. With pTipo 1 the text is the product's message for that number,
    ''' followed by pTexto when one is given; with pTipo 0 it is pTexto. pEstilo, a message box
    ''' style such as vbCritical, changes nothing.
    ''' </summary>
    Public Sub CR_ExibeErros(ByVal pNumero As Integer, ByVal pTexto As String, ByVal pEstilo As Integer, ByVal pOnde As String, ByVal pTipo As Short)
        Dim lTexto As String = pTexto

        If pTipo = 1 Then
            mMensagens.TryGetValue(pNumero, lTexto)
            If pTexto <> "" Then lTexto = lTexto & vbCrLf & pTexto
        End If
        Console.Error.WriteLine("Erro " & pNumero & " (" & pOnde & "): " & lTexto)
    End Sub

    ''' <summary>Shows a runtime error (Err.Number, Err.Description).</summary>
    Public Sub CR_TrataErros(ByVal pNumero As Integer, ByVal pDescricao As String, ByVal pEstilo As Integer, ByVal pOnde As String)
        CR_ExibeErros(pNumero, pDescricao, pEstilo, pOnde, 0)
    End Sub
End Class
