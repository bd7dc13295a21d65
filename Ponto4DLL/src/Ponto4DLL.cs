/*
 * Declares the COM-visible enums used by the interop classes, each tagged with its own Guid so the
 * type library can identify it. None sets explicit values, so members are numbered from 0 in
 * declaration order, and that integer is what crosses the COM boundary. Reordering or inserting a
 * member would shift the meaning of values already exchanged with the native side.
 */
namespace Ponto4DLL
{
    using ADODB;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Ponto4WebLogTarefasEnviadasClass logging methods take this enum: PeriodoEncerrado is 0 and
    /// BatidaManual is 3.
    /// </summary>
    [Guid("7E0343B1-6323-4B5C-A975-617F57F35D79")]
    public enum Ponto4WebTipoPendencia
    {
        PeriodoEncerrado,
        AlteracaoDadosFuncionario,
        solicitacoesWeb,
        BatidaManual
    }

    [Guid("6C4256F6-E66D-4D46-B474-4BE6877D65D9")]
    public enum RespostaCalculo
    {
        /// <summary>
        /// OK is 0 and ErroAbrirFuncionarioFinalizado is 9; adding a member after it keeps all
        /// existing numbers.
        /// </summary>
        OK,
        ErroDesconhecido,
        FuncionarioNaoEncontrado,
        PeriodoInvalido,
        ErroAbrirHorarios,
        ErroAbrirDescanso,
        ErroAbrirConfigExtra,
        ErroAbrirFaixas,
        ErroAbrirPeriodoFinalizado,
        ErroAbrirFuncionarioFinalizado
    }

    [Guid("526B13FD-E418-4199-AF72-F71F0E9C8986")]
    public enum ResultadoGerarBatidas
    {
        /// <summary>
        /// rgbOK is 0, which is also the value of a default ResultadoGerarBatidas.
        /// </summary>
        rgbOK,
        rgbCancelado,
        rgbLayoutVazio,
        rgbNomeArquivoIncorreto
    }

    [Guid("984E1B5B-E374-4F1D-BBD7-DAE521753592")]
    public enum ResultadoSalvarLogRemoto
    {
        rslrOK,
        rslrErroRede,
        rslrErroAutenticacao
    }

    [Guid("B47E27B2-C35D-4133-B28E-99777DB964C2")]
    public enum ResultadoVerificacaoAtualizacaoAutomatica
    {
        rvaaOK,
        rvaaEmpresaNaoEncontrada,
        rvaaValidadeExcedida,
        rvaaSemAtualizacaoDisponivel,
        rvaaErroRede,
        rvaaErroAutenticacao
    }

    [Guid("AC6B22B6-8388-430D-A28D-7B2BA23D53DE")]
    public enum ResultadoVerificacaoBackupRemoto
    {
        rvbrOK,
        rvbrEmpresaNaoEncontrada,
        rvbrValidadeExcedida,
        rvbrFaltaConfigFTP,
        rvbrErroRede,
        rvbrErroAutenticacao
    }

    [Guid("FA8CC564-D87C-42B6-8F09-8AD92176027B")]
    public enum ResultadoVerificacaoDesregistro
    {
        /// <summary>
        /// rvdNadaConsta is 0, so a default or unset value of this enum reads as rvdNadaConsta.
        /// </summary>
        rvdNadaConsta,
        rvdRemover,
        rvdRemoverBloquear,
        rvdRemoverBloquearEsconder
    }

    [Guid("899C0CC0-5C83-4850-8FAA-2C5160EA8133")]
    public enum ResultadoVerificacaoPonto4WebRemoto
    {
        /// <summary>
        /// rvp4wOK is 0 and the last member, rvp4wCodigoInvalido, is 6.
        /// </summary>
        rvp4wOK,
        rvp4wErroRede,
        rvp4wErroAutenticacao,
        rvp4wFaltaConfigServidor,
        rvp4wEmpresaNaoEncontrada,
        rvp4wValidadeExcedida,
        rvp4wCodigoInvalido
    }
}
