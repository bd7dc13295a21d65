''' <summary>
''' Classe que contém as propriedades do banco de dados que os dados serão importados
''' </summary>
Public Class BancoExternoImportacao
    ''' <summary>
    ''' Usuário para conexão no Banco de dados
    ''' </summary>
    Public Property Usuario As String

    ''' <summary>
    ''' Senha de conexão no Banco de dados
    ''' </summary>
    Public Property Senha As String

    ''' <summary>
    ''' Retorna ou define o nome do banco de dados
    ''' </summary>
    Public Property NomeBanco As String

    ''' <summary>
    ''' Retorna ou define o nome do servidor onde o banco de dados se encontra
    ''' </summary>
    Public Property Servidor As String

    ''' <summary>
    ''' Tipo de Banco de dados ao qual se deseja conectar
    ''' </summary>
    Public Property Tipo As TiposBancoDeDados

    ''' <summary>
    ''' Caminho das fotos dos funcionários no banco de dados.
    ''' A pasta onde ficam os arquivos com as fotos
    ''' </summary>
    Public Property CaminhoFotos As String
End Class
