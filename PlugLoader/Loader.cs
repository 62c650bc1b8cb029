/*
 * Gives the host one entry point for loading plugin assemblies, preferably into a separate
 * application domain that can be unloaded. The constructor builds that domain and a RemoteLoader
 * inside it. If that fails, it falls back to the current domain and sets IsLocal. Every load
 * method just forwards to remoteLoader.
 */
using System;

using System.Reflection;
using Far.Net.Interface;

namespace Far.Net
{
	/// <summary>
	///  Load remote plugins and unload
	/// </summary>
	public class Loader
	{
		AppDomain appDomain;
		RemoteLoader remoteLoader=null;

		public string ErrDescription="";
		public bool IsLocal=false;

		string dllName="PlugLoader.dll";
		string LoaderFullName="Far.Net.Interface.RemoteLoader";
		string DomainName="FarNetPluginsDomain";
		string setupApplicationName="FarNetPluginsSetup";

		/// <summary>
		/// Creates Loader in AppDomain
		/// </summary>
		/// <param name="pluginDirectory"> plugin plugins directory</param>
		public Loader(string pluginDirectory)
		{
			// Overwrites the default with the full path of the module holding this class, so the
			// new domain creates RemoteLoader from this same file.
			dllName=this.GetType().Module.FullyQualifiedName;

			AppDomainSetup setup = new AppDomainSetup();

			setup.ApplicationBase=pluginDirectory;
			setup.PrivateBinPath=AppDomain.CurrentDomain.BaseDirectory;

			setup.ApplicationName=setupApplicationName; // no need if ShadowCopyFiles is off
			// Shadow copying loads copies of the plugin files, so the originals in pluginDirectory
			// can still be replaced while loaded.
			setup.ShadowCopyFiles="true";
			setup.ShadowCopyDirectories=pluginDirectory;

			IsLocal=false;
			try
			{
				appDomain=AppDomain.CreateDomain(DomainName,null,setup);
			}
			catch(Exception ex)
			{
				// A failure leaves appDomain null, which skips the remote step and leads to the
				// fallback below.
				ErrDescription=ex.Message;
			}
			object d=null;
			if(appDomain!=null)
			{
				try
				{
					d=appDomain.CreateInstanceFromAndUnwrap(dllName,LoaderFullName);
				}
				catch(Exception ex)
				{
					ErrDescription=ex.Message;
					AppDomain.Unload(appDomain);
				}
				remoteLoader = d as RemoteLoader;
			}
			// ERROR
			if(remoteLoader==null)
			{
				// This fixed text replaces any exception message stored above. Plugins then load
				// into the host's own domain, which Unload leaves in place.
				ErrDescription="Чума какая-то...";
				appDomain=AppDomain.CurrentDomain;
				appDomain.SetShadowCopyFiles();
				appDomain.SetShadowCopyPath(pluginDirectory);
				remoteLoader = new RemoteLoader();
				IsLocal=true;
			}
		}
		/// <summary>
		/// Loads assembly and returns first plugin class in PluginList
		/// </summary>
		/// <param name="filename"></param>
		/// <returns></returns>
		public PluginList LoadAssembly(string filename)
		{
			return remoteLoader.LoadAssembly(filename);
		}
		/// <summary>
		/// Compile and loads assembly and returns first plugin class in PluginList
		/// </summary>
		/// <param name="filename">Source filename</param>
		/// <param name="ReferencedAssemblies">Referebce</param>
		/// <returns></returns>
		public PluginList CompileAndLoadAssembly(string filename, string[] ReferencedAssemblies)
		{
			return remoteLoader.CompileAndLoadAssembly(filename, ReferencedAssemblies);
		}

		public PluginList LoadAssembly(AssemblyName fileRef)
		{
			return remoteLoader.LoadAssembly(fileRef);
		}
		/// <summary>
		/// Only a separate domain is unloaded. Exceptions are swallowed, and appDomain keeps its
		/// value if unloading failed.
		/// </summary>
		public void Unload()
		{
			if(!IsLocal)
			{
				try
				{
					AppDomain.Unload(appDomain);
					appDomain=null;
				}
				catch(Exception) { }
			}
		}

	}
}
