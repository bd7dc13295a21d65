Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: AssemblyTitle("Configurador de Banco de Dados")>
<Assembly: AssemblyProduct("ConfiguradorBancoDeDados")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
<Assembly: InternalsVisibleTo("ConfiguradorBancoDeDados.Tests")>
