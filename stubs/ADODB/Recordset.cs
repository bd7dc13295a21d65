// Stand-in for the ADO primary interop assembly (adodb.dll, served by no registry): only the Recordset type that 002 names.
namespace ADODB
{
    public interface Recordset
    {
    }
}
