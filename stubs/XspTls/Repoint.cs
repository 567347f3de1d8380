// Part of the xsp4 stand-in (see MonoSecurityTls.cs): points xsp4.exe's references to the removed
// Mono.Security.Protocol.Tls types at the stand-in assembly. Usage: Repoint <xsp4.exe> <out.exe> <stand-in.dll>
using System;
using System.Linq;
using Mono.Cecil;

class Repoint
{
	static int Main(string[] args)
	{
		var module = ModuleDefinition.ReadModule(args[0]);
		var standIn = AssemblyDefinition.ReadAssembly(args[2]).Name;
		var reference = new AssemblyNameReference(standIn.Name, standIn.Version) { PublicKeyToken = standIn.PublicKeyToken };
		module.AssemblyReferences.Add(reference);
		int count = 0;
		foreach (var type in module.GetTypeReferences().Where(t => t.Namespace == "Mono.Security.Protocol.Tls"))
		{
			type.Scope = reference;
			if (type.Name == "SecurityProtocolType") type.IsValueType = true;
			count++;
		}
		if (count == 0) { Console.WriteLine("nothing to re-point"); return 1; }
		module.Write(args[1]);
		Console.WriteLine("re-pointed " + count + " type references to " + standIn.FullName);
		return 0;
	}
}
