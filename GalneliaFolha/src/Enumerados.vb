''' <summary>
''' Enumerados de domínio gravados nas tabelas (eventos.tipo, funcionarios.tipo_contrato,
''' funcionarios.especie_pagto, funcionarios.estado_civil) e os enumerados gerais da biblioteca.
''' </summary>
Public Module Enumerados

    ''' <summary>
    ''' Crédito (0) soma e Débito (1) desconta, como nas consultas de Folha.
    ''' </summary>
    Public Enum TipoEvento As Byte
        Credito = 0
        Debito = 1
        Beneficio = 2
        AdiantamentoDespesas = 3
        Outros = 4
    End Enum

    Public Enum TipoContrato As Byte
        Mensalista = 0
        Horista = 1
    End Enum

    ''' <summary>
    ''' Transferência bancária é o depósito em conta: só ela guarda a conta da empresa e só o
    ''' depósito mostra os dados bancários nos relatórios.
    ''' </summary>
    Public Enum TipoFormaPagto As Byte
        Dinheiro = 0
        Cheque = 1
        Deposito = 2
        TranferenciaBancaria = Deposito
        Outro = 3
    End Enum

    Public Enum TipoEstadoCivil As Byte
        Solteiro = 0
        Casado = 1
        Divorciado = 2
        Viuvo = 3
        Outros = 4
    End Enum

    ''' <summary>
    ''' O valor é enviado ao fornecedor (EnviarDadosSoftware); 2 e 3 são os dois tipos Oracle.
    ''' </summary>
    Public Enum TiposBancoDeDados As Byte
        ADONet = 0
        SQLServer = 1
        NativeOracle10 = 2
        OracleMS = 3
        FirebirdServer = 4
        SQLServerCE = 5
    End Enum

    Public Enum ResultadoGravacao As Byte
        OK
        DescricaoVazia
        DescricaoJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusao As Byte
        OK
        TemRegistrosEmFuncionarios
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum TipoTelaAjuda
        AtualizacoesAutomaticas
        BackupRemoto
        Bancos
        ConfigEspeciais
        ContasCorrentes
        CopiaDeSeguranca
        Departamentos
        Empresas
        Estruturas
        Eventos
        ExamesMedicos
        Feriados
        FolhaPagamento
        Funcionarios
        Funcoes
        HistoricoFuncionarios
        ImportacaoFuncionarios
        LancamentosFuturos
        LayoutHolerite
        LayoutsPagamentos
        LogsDeInformacoes
        MensagensUsuarios
        PerguntasAdicionais
        PlanoSaude
        RelatorioCustoFolha
        RelatorioEventosFolha
        RelatorioFuncionarios
        RelatoriosPersonalizados
        RelatoriosPersonalizadosImpressao
        RestricaoCadastros
        RestricaoMenus
        TiposDeFotos
        Tributacoes
        Usuarios
    End Enum

End Module

''' <summary>
''' Controle de criação e alteração do registro (colunas criacao_usu_id, criacao_data,
''' alteracao_usu_id e alteracao_data).
''' </summary>
Public Structure ControleDeRegistro
    Dim CriacaoIDUsuario As Integer
    Dim CriacaoData As Date
    Dim AlteracaoIDUsuario As Integer
    Dim AlteracaoData As Date
End Structure
