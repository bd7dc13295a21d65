' Textos das mensagens da biblioteca; a Sessao os substitui pela tradução do idioma escolhido.
Public Module modTEXTODBA
    Public TEXTODBA_Falha_ao_conectar_com_o_banco_de_dados As String = "Falha ao conectar com o banco de dados"
    Public TEXTODBA_Banco_de_dados_ja_existente As String = "Banco de dados já existente"
    Public TEXTODBA_linhas_afetadas As String = "linhas afetadas"
    Public TEXTODBA_Comando_executado_com_exito As String = "Comando executado com êxito"
    Public TEXTODBA_Cancelado_pelo_usuario As String = "Cancelado pelo usuário"
    Public TEXTODBA_Falha_ao_inicializar_banco_de_dados As String = "Falha ao inicializar banco de dados"
    Public TEXTODBA_Faltaram_comandos As String = "Faltaram comandos"
End Module
