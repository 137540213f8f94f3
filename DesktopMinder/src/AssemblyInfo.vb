' What the program says of itself, read by its About box and progress box (My.Application.Info) and by a file's properties; the build writes none (GenerateAssemblyInfo is off).
<Assembly: System.Reflection.AssemblyTitle("Desktop Minder")>
<Assembly: System.Reflection.AssemblyProduct("Desktop Minder")>
<Assembly: System.Reflection.AssemblyCompany("Norbenia")>
<Assembly: System.Reflection.AssemblyCopyright("Copyright © Norbenia")>
