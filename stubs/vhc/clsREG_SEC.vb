' Stand-in for the licence component vhc (clsREG_SEC): it accepts no key and never answers RegistroOK.
Public Enum SituacoesRegistro
    RegistroOK
    RegistroNaoConfigurado
    LimitePessoasExcedido
    LimiteEquipamentosExcedido
    DataDoWindowsAlterada
    ValidadeExcedida
    TentativasEsgotadas
    LimiteVisitantesExcedido
End Enum

Public Enum TiposQuantidadesPessoas As Byte
    Ate200 = 0
    Ate1000 = 1
    Ilimitado = 3
    Ate400 = 4
    Ate600 = 5
    Ate800 = 6
End Enum

Public Enum TipoSistema
    MiniFolhaNet
End Enum

Public Enum ModalidadeRegistro
    Mensalidade
    RegistroNormal
End Enum

Public Structure stuCONFIGS_REGISTRO
    Dim CodFabricante As String
    Dim DataSisCfg As String
    Dim DataValidade As String
    Dim TSistema As TipoSistema
    Dim TipoMensalidade As ModalidadeRegistro
    Dim QuantidadePessoas As TiposQuantidadesPessoas
    Dim RegEmpresaCNPJ As String
    Dim RegEmpresaNome As String
    Dim RegEmpresaID As Integer
    Dim RodandoPorRede As Boolean
    Dim SemHD As Boolean
    Dim SistemaNPessoas As Integer
    Dim SistemaNEquips As Integer
    Dim NEquipamentos As Integer
    Dim SistemaNVisitantesAtivos As Integer
End Structure

Public Class clsREG_SEC

    Public Sub IniciaConfigs(Configs As stuCONFIGS_REGISTRO)
    End Sub

    Public Sub PreparaTabRegistroSistema()
    End Sub

    Public Sub InsereTabRegistroSistema(IDProduto As Integer, Chave As String)
    End Sub

    ' Without the real component no stored key is valid.
    Public Function ProcessaRegistrosPendentes() As SituacoesRegistro
        Return SituacoesRegistro.RegistroNaoConfigurado
    End Function

    Public Sub TabRegistroMovePrimeiro()
    End Sub

    ' There are no valid registrations to list.
    Public Function TabRegistroDados(ByRef IDProduto As Integer, ByRef IDEmpresa As Integer, ByRef Nome As String, ByRef Registro As String) As Boolean
        Return False
    End Function

    ' No typed key is accepted.
    Public Function ComparaChaveRegistro(IDProduto As Integer, Chave As String, Gravar As Boolean) As Boolean
        Return False
    End Function

    Public Function PermiteRodarEmRede() As Boolean
        Return False
    End Function

End Class
