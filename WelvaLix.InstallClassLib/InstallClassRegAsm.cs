/*
 * Registers an assembly for COM when installed and unregisters it when uninstalled. Both steps
 * take the assembly's file path from the installer's "name" context parameter, load that file, and
 * pass it to RegistrationServices after the base Installer step has run.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Configuration.Install;
using System.Reflection;
using System.Runtime.InteropServices;

namespace WelvaLix.InstallClassLib
{
	/// <summary>
	/// Installer tools that scan this assembly pick up only classes marked with this attribute.
	/// </summary>
	[RunInstallerAttribute(true)]
	public class InstallClassRegAsm : System.Configuration.Install.Installer
	{
		public InstallClassRegAsm()
			: base()
		{
		}

		public override void Install(IDictionary savedState)
		{
			base.Install(savedState);

			// A missing "name" parameter makes the indexer return null, so ToString throws before
			// anything is registered.
			String assemblyname = Context.Parameters["name"].ToString();
			Trace.WriteLine(String.Format("Install {0}", assemblyname));
			Assembly assemblyToRegister = Assembly.LoadFrom(assemblyname);
			RegistrationServices RegAsm = new RegistrationServices();
			// SetCodeBase records the file location in the registry, so COM clients can load the
			// assembly from where it sits.
			RegAsm.RegisterAssembly(assemblyToRegister, AssemblyRegistrationFlags.SetCodeBase);
		}

		public override void Uninstall(IDictionary savedState)
		{
			base.Uninstall(savedState);

			String assemblyname = Context.Parameters["name"].ToString();
			Trace.WriteLine(String.Format("Uninstall {0}", assemblyname));
			Assembly assemblyToRegister = Assembly.LoadFrom(assemblyname);
			RegistrationServices RegAsm = new RegistrationServices();
			RegAsm.UnregisterAssembly(assemblyToRegister);
		}
	}
}
