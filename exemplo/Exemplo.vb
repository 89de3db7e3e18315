''' <summary>
''' Does a caller's part: hands CRGerenciadorEmpresas a connection, saves the company given on the
''' command line (inclusion when its code is new, change otherwise), stores its logo when a file is
''' given, then lists every company.
''' Uso: Exemplo código razão_social nome_fantasia tipo código_holding [logotipo]
''' </summary>
Module Exemplo
    Function Main(ByVal pArgs As String()) As Integer
        If pArgs.Length < 5 Then
            Console.Error.WriteLine("Uso: Exemplo código razão_social nome_fantasia tipo código_holding [logotipo]")
            Return 1
        End If
        Dim lCnx As New ADODB.Connection
        lCnx.Open(If(Environment.GetEnvironmentVariable("CR_CONEXAO"), "Host=localhost;Username=crempmgr;Password=crempmgr;Database=crempmgr"))
        Using lEmp As New CREmpMgr80.CRGerenciadorEmpresas
            lEmp.CR_BDConexao = lCnx
            lEmp.CR_TotalSet = False
            lEmp.CR_BDClasse = 1
            lEmp.CR_TempPath = IO.Path.GetTempPath()
            lEmp.CR_NroEstacao = 1
            '---Inclusão quando o código não existe, alteração quando existe
            lEmp.CR_CodEmpresa = pArgs(0)
            lEmp.CR_BuscaEmpresas()
            Informa("CR_BuscaEmpresas", lEmp.CR_Retorno)
            Dim lModo As Short = If(lEmp.CR_Retorno = 1, 1S, 2S)
            lEmp.CR_RazaoSocial = pArgs(1)
            lEmp.CR_NomeFantasia = pArgs(2)
            lEmp.CR_TipoEmpresa = pArgs(3)
            lEmp.CR_CodEmpresaHolding = pArgs(4)
            lEmp.CR_Salva(lModo)
            Informa("CR_Salva", lEmp.CR_Retorno)
            If lEmp.CR_Retorno = 0 Then Console.WriteLine(If(lModo = 1, "Incluída: ", "Alterada: ") & pArgs(0))
            If pArgs.Length > 5 AndAlso Not lEmp.CR_InsereLogotipo(pArgs(5)) Then
                Console.WriteLine("CR_InsereLogotipo: logotipo não gravado")
            End If
            '---Lista todas as empresas
            lEmp.CR_TotalSet = True
            lEmp.CR_BuscaEmpresas()
            Informa("CR_BuscaEmpresas", lEmp.CR_Retorno)
            Do While lEmp.CR_Retorno = 0
                Console.WriteLine(lEmp.CR_CodEmpresa & " | " & lEmp.CR_RazaoSocial & " | " & lEmp.CR_NomeFantasia & " | " & lEmp.CR_TipoEmpresa & " | holding " & lEmp.CR_CodEmpresaHolding)
                lEmp.CR_LeProximo()
            Loop
            Console.WriteLine("Empresas lidas: " & lEmp.CR_NroRegistros)
            Console.WriteLine("CR_HoldingUnica: " & lEmp.CR_HoldingUnica())
        End Using
        lCnx.Close()
        Return 0
    End Function

    Private Sub Informa(ByVal pMetodo As String, ByVal pRetorno As Short)
        If pRetorno <> 0 Then Console.WriteLine(pMetodo & ": CR_Retorno " & pRetorno)
    End Sub
End Module
