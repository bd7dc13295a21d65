/*
 * Declares the COM-imported interfaces that C# code uses to create and hold the Ponto4 web
 * objects. Each interface combines a default interface (_Ponto4WebX) with a CoClass, so writing
 * new Ponto4WebX() creates the class named in CoClass and returns it typed as this interface. Five
 * of them also inherit an event interface, so subscribers reach the events through the same
 * reference. These event interfaces are declared empty here.
 */
namespace Ponto4DLL
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The Guid gives the interface ID the runtime uses when it casts the created object, and
    /// CoClass names the class that new instantiates.
    /// </summary>
    [ComImport, Guid("2054a354-702f-4550-8cfd-d40e7b76b6ea"), CoClass(typeof(Ponto4WebEnvioEstruResponClass))]
    public interface Ponto4WebEnvioEstruRespon : _Ponto4WebEnvioEstruRespon, __Ponto4WebEnvioEstruRespon_Event
    {
    }

    [ComImport, Guid("6c824fe1-d34c-4a78-8743-5a647b497395"), CoClass(typeof(Ponto4WebEnvioEstruturasClass))]
    public interface Ponto4WebEnvioEstruturas : _Ponto4WebEnvioEstruturas, __Ponto4WebEnvioEstruturas_Event
    {
    }

    /// <summary>
    /// Like LogTarefasEnviadas, Pendencias and Solicitacoes, this interface inherits no event
    /// interface, so no events can be subscribed through it.
    /// </summary>
    [ComImport, Guid("c880ea56-def0-4064-907b-68c56d6b8ad1"), CoClass(typeof(Ponto4WebEnvioFuncaoClass))]
    public interface Ponto4WebEnvioFuncao : _Ponto4WebEnvioFuncao
    {
    }

    [ComImport, Guid("a0356702-01b5-491d-b7fc-84c246459f37"), CoClass(typeof(Ponto4WebEnvioHorariosClass))]
    public interface Ponto4WebEnvioHorarios : _Ponto4WebEnvioHorarios, __Ponto4WebEnvioHorarios_Event
    {
    }

    [ComImport, Guid("6397fe42-7cbf-4c54-ad71-f18494d0eb00"), CoClass(typeof(Ponto4WebEnvioJustificativaClass))]
    public interface Ponto4WebEnvioJustificativa : _Ponto4WebEnvioJustificativa, __Ponto4WebEnvioJustificativa_Event
    {
    }

    [ComImport, Guid("b4ad5ad1-b06d-4303-a227-696404f9d4ca"), CoClass(typeof(Ponto4WebFuncionariosClass))]
    public interface Ponto4WebFuncionarios : _Ponto4WebFuncionarios, __Ponto4WebFuncionarios_Event
    {
    }

    [ComImport, Guid("bcf58cda-ff8d-4a62-a4f5-b1106d157be6"), CoClass(typeof(Ponto4WebLogTarefasEnviadasClass))]
    public interface Ponto4WebLogTarefasEnviadas : _Ponto4WebLogTarefasEnviadas
    {
    }

    [ComImport, Guid("025ddbb4-30f5-41cf-beac-655b46ac9fbc"), CoClass(typeof(Ponto4WebPendenciasClass))]
    public interface Ponto4WebPendencias : _Ponto4WebPendencias
    {
    }

    [ComImport, Guid("eefeffa4-15f4-4c28-a1f0-4287db58241c"), CoClass(typeof(Ponto4WebSolicitacoesClass))]
    public interface Ponto4WebSolicitacoes : _Ponto4WebSolicitacoes
    {
    }

    // The events of the source interfaces (__Ponto4WebX, named in ComSourceInterfaces) are not in the repo.
    [ComVisible(false), TypeLibType((short) 0x10)]
    public interface __Ponto4WebEnvioEstruRespon_Event
    {
    }

    [ComVisible(false), TypeLibType((short) 0x10)]
    public interface __Ponto4WebEnvioEstruturas_Event
    {
    }

    [ComVisible(false), TypeLibType((short) 0x10)]
    public interface __Ponto4WebEnvioHorarios_Event
    {
    }

    [ComVisible(false), TypeLibType((short) 0x10)]
    public interface __Ponto4WebEnvioJustificativa_Event
    {
    }

    [ComVisible(false), TypeLibType((short) 0x10)]
    public interface __Ponto4WebFuncionarios_Event
    {
    }

    // Ponto4's task kinds (not 004's AgendaTarefas.TipoTarefa); the members are not in the repo.
    public enum TipoTarefa
    {
    }
}
