' What the program says of itself, read by a file's properties (Desktop Minder's Properties drawer and shortcut names); the build writes none (GenerateAssemblyInfo is off).
<Assembly: System.Reflection.AssemblyTitle("Set Up Email")>
<Assembly: System.Reflection.AssemblyProduct("Desktop Minder")>
<Assembly: System.Reflection.AssemblyCompany("Norbenia")>
<Assembly: System.Reflection.AssemblyCopyright("Copyright © Norbenia")>
