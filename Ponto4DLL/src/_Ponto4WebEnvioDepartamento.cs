/*
 * COM interface that takes a client code, sends one department by integer ID together with a
 * chaveAnterior string, and removes one by its description string.
 */
namespace Ponto4DLL
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System;

    [Guid("f8e562ee-7d49-44af-8866-47124711288e"), TypeLibType((short) 0x10d0), ComImport]
    public interface _Ponto4WebEnvioDepartamento
    {
        [DispId(0x60070800)]
        void InformarClienteCodigo([In] int codigo);
        /// <summary>
        /// The result comes back as a COM interface pointer, so the caller receives a
        /// runtime-callable wrapper around the object rather than a copy of its data.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070801)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio EnviarDepartamento([In] int DepartamentoID, [In, MarshalAs(UnmanagedType.BStr)] string chaveAnterior);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60070802)]
        Galnelia.Ponto4Web.Cliente.ResultadoEnvio ExcluirDepartamento([In, MarshalAs(UnmanagedType.BStr)] string departamentoDescricao);
    }
}
