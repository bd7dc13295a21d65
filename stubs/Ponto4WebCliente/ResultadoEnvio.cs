// Stand-in for the Ponto4 web client's ResultadoEnvio (outside assembly, not in the repo): 002 only returns it, nothing reads it.
namespace Galnelia.Ponto4Web.Cliente
{
    public interface ResultadoEnvio
    {
    }
}
