/*
 * COM interface for schedules that takes a client code, sends a VARIANT batch or one schedule by
 * its integer Numero, removes one by Numero given as a string, and exposes LimparItensEnviados and
 * CancelarEnvio.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [ComImport, Guid("a0356702-01b5-491d-b7fc-84c246459f37"), TypeLibType((short) 0x10d0)]
    public interface _Ponto4WebEnvioHorarios
    {
        [DispId(0x60070802)]
        void InformarClienteCodigo([In] int codigo);
        [DispId(0x60070803)]
        void LimparItensEnviados();
        [DispId(0x60070804)]
        [return: MarshalAs(UnmanagedType.Interface)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarHorarios([In, MarshalAs(UnmanagedType.Struct)] object Funcionarios);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070805)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarHorario([In] int Numero, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        /// <summary>
        /// ExcluirHorario takes Numero as a BSTR while EnviarHorario takes it as an int, so callers
        /// convert the number to text before removal.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070806)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ExcluirHorario([In, MarshalAs(UnmanagedType.BStr)] string Numero);
        /// <summary>
        /// CancelarEnvio is declared last here, so its vtable slot differs from sibling interfaces
        /// that declare it earlier.
        /// </summary>
        [DispId(0x60070807)]
        void CancelarEnvio();
    }
}
