Imports System.Reflection

<Assembly: AssemblyTitle("BQOWSWebService")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
