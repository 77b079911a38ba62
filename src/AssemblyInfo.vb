Imports System
Imports System.Reflection


<Assembly: AssemblyTitle("GalaxyTRACK Host")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("RenleTro Microsystems LLC")> 
<Assembly: AssemblyProduct("GalaxyTRACK Host")> 
<Assembly: AssemblyCopyright("Copyright © RenleTro Microsystems LLC 2012")> 
<Assembly: AssemblyTrademark("")> 

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
' You can specify all the values or you can default the Build and Revision Numbers 
' by using the '*' as shown below:
' <Assembly: AssemblyVersion("1.0.*")> 

<Assembly: AssemblyVersion("3.0.1.0")> 
<Assembly: AssemblyFileVersion("3.0.1.0")> 
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("GalaxyTRACK_Host.Tests")>
