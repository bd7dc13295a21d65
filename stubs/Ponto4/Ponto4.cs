// Stand-in for the Ponto4 product (its COM server cannot run under Mono): an Interop.Ponto4DLL with plain classes of
// the same names and members as 002's clsP4_PRINCIPAL/clsCALCULOS, reading the file Ponto4.txt in the install folder:
//   TotaisDecimais=True | Colunas=A|B|C | Eventos=D|E | Valores=NFolha|yyyy-MM-dd|TipoColuna (0 columns, 1 events)|Name|Unit|Quantity|Total
namespace Ponto4DLL
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;

    public interface _clsP4_PRINCIPAL
    {
        string CaminhoAplicacao { get; set; }
        bool Inicializar(ref bool OK);
        void Finalizar();
    }

    public interface clsP4_PRINCIPAL : _clsP4_PRINCIPAL
    {
    }

    public interface _clsCALCULOS
    {
        string RetornaColunasMiniFolhaNet();
        string RetornaEventosMiniFolhaNet();
        bool TotaisDecimaisMiniFolha();
        object RetornaValoresMiniFolhaNet(string NFolha, DateTime DataInicial, DateTime DataFinal, short TipoColuna);
    }

    public interface clsCALCULOS : _clsCALCULOS
    {
    }

    public class clsP4_PRINCIPALClass : clsP4_PRINCIPAL
    {
        // As in the COM server, what Inicializar opens is global and clsCALCULOS reads it.
        internal static string[] Linhas;

        public virtual string CaminhoAplicacao { get; set; }

        public virtual bool Inicializar(ref bool OK)
        {
            string arquivo = Path.Combine(CaminhoAplicacao.Replace('\\', '/'), "Ponto4.txt");
            OK = File.Exists(arquivo);
            Linhas = OK ? File.ReadAllLines(arquivo) : null;
            return OK;
        }

        public virtual void Finalizar()
        {
            Linhas = null;
        }
    }

    public class clsCALCULOSClass : clsCALCULOS
    {
        private static IEnumerable<string> Valores(string chave) =>
            clsP4_PRINCIPALClass.Linhas.Where(l => l.StartsWith(chave + "=")).Select(l => l.Substring(chave.Length + 1));

        public virtual string RetornaColunasMiniFolhaNet() => Valores("Colunas").FirstOrDefault();

        public virtual string RetornaEventosMiniFolhaNet() => Valores("Eventos").FirstOrDefault();

        public virtual bool TotaisDecimaisMiniFolha() => Valores("TotaisDecimais").FirstOrDefault() == "True";

        /// <summary>
        /// Returns a managed string[,] directly. The interop declaration instead receives a VARIANT
        /// (UnmanagedType.Struct) from the COM server. Rows are selected when the folha and
        /// TipoColuna match and the date falls inside the period, compared by whole day.
        /// </summary>
        public virtual object RetornaValoresMiniFolhaNet(string NFolha, DateTime DataInicial, DateTime DataFinal, short TipoColuna)
        {
            var linhas = Valores("Valores").Select(v => v.Split('|')).Where(c => c[0] == NFolha && c[2] == TipoColuna.ToString() &&
                DateTime.ParseExact(c[1], "yyyy-MM-dd", CultureInfo.InvariantCulture) >= DataInicial.Date &&
                DateTime.ParseExact(c[1], "yyyy-MM-dd", CultureInfo.InvariantCulture) <= DataFinal.Date).ToList();
            var retorno = new string[linhas.Count, 4];
            for (int i = 0; i < linhas.Count; i++)
                for (int j = 0; j < 4; j++)
                    retorno[i, j] = linhas[i][3 + j];
            return retorno;
        }
    }
}
