/*
 * Does the actual loading inside whichever domain Loader chose. It loads an assembly by name or
 * reference, or compiles a .vb or .js source file with CodeDOM, then turns qualifying types into a
 * PluginList. The public entry points catch every exception and return an empty list, so callers
 * see failure only as a Count of 0. Compiler errors are appended to a log file beside the source
 * and announced in a message box.
 */
using System;
using System.Reflection;

using System.Text;
using System.IO;


namespace Far.Net.Interface
{
	/// <summary>
	/// Summary description for Loader.
	/// </summary>
	/// 
	public class RemoteLoader: MarshalByRefObject
	{
		public string test="жопа";
		public RemoteLoader()
		{
		}
		// Loads assembly from source, ReferencedAssemblies - 
		public PluginList CompileAndLoadAssembly(string filename, string[] ReferencedAssemblies)
		{
			// If GetAssembly returns null, for an unknown extension or a failed VB compile,
			// LoadAssembly(null) throws and the empty list is returned.
			PluginList retVal=new PluginList();
			try
			{
				Assembly assembly=this.GetAssembly(filename, ReferencedAssemblies);
				retVal=this.LoadAssembly(assembly);
			}
			catch(Exception)
			{
			}
			return retVal;
		}
		// Loads assembly
		public PluginList LoadAssembly(string filename)
		{
			PluginList retVal=new PluginList();
			try
			{
				// filename is passed as an assembly name and resolved through the domain's probing
				// paths; it is not opened as a path.
				Assembly assembly=AppDomain.CurrentDomain.Load(filename);
				retVal=LoadAssembly(assembly);
			}
			catch(Exception)
			{
			}
			return retVal;
		}
		public PluginList LoadAssembly(AssemblyName fileRef)
		{
			PluginList retVal=new PluginList();
			try
			{
				Assembly assembly=AppDomain.CurrentDomain.Load(fileRef);
				retVal=this.LoadAssembly(assembly);
			}
			catch(Exception)
			{
			}
			return retVal;
		}
		public PluginList LoadAssembly(Assembly assembly)
		{
			PluginList retVal=new PluginList();
			// GetTypes throws if a type cannot load; this overload does not catch that, but the
			// three callers above do.
			foreach(Type t in assembly.GetTypes() )
				retVal.AddAllFromType(t);
			return retVal;
		}

		Assembly GetAssembly(string filename, string[] ReferencedAssemblies)
		{
			// Extension includes the dot and is compared case-sensitively, so "x.VB" or any other
			// suffix yields null.
			switch(new FileInfo(filename).Extension)
			{
				case ".vb" :
					return CompileVBNET(filename, ReferencedAssemblies);
				case ".js" :
					return CompileJSNET(filename, ReferencedAssemblies);
			}
			return null;
		}

		Assembly CompileJSNET(string filename, string[] ReferencedAssemblies)
		{
			Microsoft.JScript.JScriptCodeProvider provider = new Microsoft.JScript.JScriptCodeProvider();
			System.CodeDom.Compiler.ICodeCompiler icc = provider.CreateCompiler();

			// Set Compiler Parameters
			System.CodeDom.Compiler.CompilerParameters cp = new System.CodeDom.Compiler.CompilerParameters();
			cp.GenerateExecutable= false;
			cp.GenerateInMemory=true;
			// For source "a.js" the output file is "a.js" plus the suffix plus ".dll"; the error
			// branch looks for exactly this file.
			cp.OutputAssembly = filename+"(you can remove this file)";
			cp.OutputAssembly+=".dll";
			cp.ReferencedAssemblies.AddRange(ReferencedAssemblies);
			System.CodeDom.Compiler.CompilerResults cr=null;
			bool err=false;
			try
			{
				cr = icc.CompileAssemblyFromFile( cp, filename );
			
				if(cr.Errors.HasErrors)
				{
					string errFileName=filename+".log";
					// Appends, in Unicode, one block per failed compile: a timestamp, the compiler
					// output, the errors, then a 33-dash rule and a blank line.
					System.IO.StreamWriter sw=new System.IO.StreamWriter(errFileName,true,Encoding.Unicode);
					sw.WriteLine("Compiled at {0}",DateTime.Now);

					for(int i=0; i< cr.Output.Count; i++)
					{
						sw.WriteLine(cr.Output[i]);
					}
					sw.WriteLine("Errors:");

					for(int i=0; i<cr.Errors.Count; i++)
					{
						sw.WriteLine(cr.Errors[i].ToString());
					}
					sw.WriteLine(new string('-',33));
					sw.WriteLine();
					sw.Flush();
					sw.Close();
					System.Windows.Forms.MessageBox.Show("Compilation error(s) in file\n"+filename+"\nLook to logfile\n"+errFileName,
						"Far.Net",
						System.Windows.Forms.MessageBoxButtons.OK,
						System.Windows.Forms.MessageBoxIcon.Error,
						System.Windows.Forms.MessageBoxDefaultButton.Button1,
						System.Windows.Forms.MessageBoxOptions.ServiceNotification)
						;
				}
				// Compile errors do not return early here; touching CompiledAssembly and its types
				// makes a missing or unloadable result throw inside the try, sending it to the err
				// branch.
				cr.CompiledAssembly.GetTypes();
			}
			catch(Exception)
			{
				err=true;
			}
			if(!err)
			{
				cr.TempFiles.KeepFiles=false;
				return cr.CompiledAssembly;
			}
			else
			{
				// If the output file exists, it is loaded by codebase and then deleted; a failed
				// delete still returns the loaded assembly.
				Assembly retVal=null;
				AssemblyName an=new AssemblyName();
				an.CodeBase=cp.OutputAssembly;
				FileInfo fl=new FileInfo(an.CodeBase);
				if(fl.Exists)
				{
					try
					{
						retVal=AppDomain.CurrentDomain.Load(an);
						fl.Delete();
					}
					catch { }
				}
				return retVal;
			}
		}

		Assembly CompileVBNET(string filename, string[] ReferencedAssemblies)
		{
			Microsoft.VisualBasic.VBCodeProvider provider = new Microsoft.VisualBasic.VBCodeProvider();
			System.CodeDom.Compiler.ICodeCompiler icc = provider.CreateCompiler();

			// Set Compiler Parameters
			System.CodeDom.Compiler.CompilerParameters cp = new System.CodeDom.Compiler.CompilerParameters();
			cp.GenerateExecutable= false;
			cp.GenerateInMemory=true;
			// Unlike the JScript path, ".dll" is not added here; the fallback below appends it
			// when looking for the file.
			cp.OutputAssembly = filename+"(you can remove this file)";

			cp.ReferencedAssemblies.AddRange(ReferencedAssemblies);
			cp.CompilerOptions="/optimize+";
			System.CodeDom.Compiler.CompilerResults cr=null;
			bool err=false;
			try
			{
				// Only an exception from the compiler call itself goes to the fallback; ordinary
				// compile errors are logged and return null.
				cr = icc.CompileAssemblyFromFile( cp, filename );
			}
			catch
			{
				err=true;
			}
			if(!err)
			{
				cr.TempFiles.KeepFiles=false;
				if(cr.Errors.HasErrors)
				{
					//VB.NET Error Log File Name
					string errFileName=filename+".log";
					System.IO.StreamWriter sw=new System.IO.StreamWriter(errFileName,true,Encoding.Unicode);
					sw.WriteLine("Compiled at {0}",DateTime.Now);

					for(int i=0; i< cr.Output.Count; i++)
						sw.WriteLine(cr.Output[i]);

					sw.WriteLine("Errors:");

					for(int i=0; i<cr.Errors.Count; i++)
						sw.WriteLine(cr.Errors[i].ToString());
					sw.WriteLine(new string('-',33));
					sw.WriteLine();
					sw.Flush();
					sw.Close();
					System.Windows.Forms.MessageBox.Show("Compilation error(s) in file\n"+filename+"\nLook to logfile\n"+errFileName,
						"Far.Net",
						System.Windows.Forms.MessageBoxButtons.OK,
						System.Windows.Forms.MessageBoxIcon.Error,
						System.Windows.Forms.MessageBoxDefaultButton.Button1,
						System.Windows.Forms.MessageBoxOptions.ServiceNotification)
						;
					return null;
				}
				return cr.CompiledAssembly;
			}
			else
			{
				Assembly retVal=null;
				AssemblyName an=new AssemblyName();
				an.CodeBase=cp.OutputAssembly + ".dll";
				FileInfo fl=new FileInfo(an.CodeBase);
				if(fl.Exists)
				{
					try
					{
						retVal=AppDomain.CurrentDomain.Load(an);
						fl=new FileInfo(an.CodeBase);
						fl.Delete();
					}
					catch { }
				}
				return retVal;
			}
		}



	}
}
