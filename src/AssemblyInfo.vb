Imports System.Reflection
Imports System.Runtime.InteropServices

' As informações gerais sobre um assembly são controladas por meio do seguinte 
' conjunto de atributos. Altere estes atributos para modificar as informações
' associadas a um assembly.

' Examine os valores dos atributos de assembly para verificar se as informações a seguir são corretas.
<Assembly: AssemblyTitle("DBStructure")>
<Assembly: AssemblyDescription("")>
<Assembly: AssemblyCompany("Example Software")>
<Assembly: AssemblyProduct("DBStructure")>
<Assembly: AssemblyCopyright("Copyright ©  2022")>
<Assembly: AssemblyTrademark("")>

<Assembly: ComVisible(False)>

<Assembly: AssemblyVersion("3.69.103.0")>
<Assembly: AssemblyFileVersion("3.69.103.0")>
