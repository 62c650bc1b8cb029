/*
 * Holds the plugins found in one or more assemblies and goes back to the host, through a proxy
 * when built in another domain. AddAllFromType creates an instance of each qualifying type, and
 * Merge combines lists. InitAll later gives every instance the host object, recording failures
 * instead of throwing them.
 */
using System;
using System.Collections;
using Microsoft.VisualBasic;

namespace Far.Net
{
	/// <summary>
	/// List of plugins
	/// </summary>
	public class PluginList:MarshalByRefObject, IEnumerable
	{
		ArrayList plugins=new ArrayList();
		string PluginClassName="Far.Net.FarNetPlugin";

		Exception err=null;
		ArrayList errors=new ArrayList();

		public PluginList()
		{
		}

		internal ArrayList Plugins
		{
			get{return plugins;}
		}
		public IEnumerator GetEnumerator()
		{
			return new PluginListEnumerator(this);
		}
		public void Add(Plugin plugin)
		{
			plugins.Add(plugin);
		}
		public void Merge(PluginList pluginList)
		{
			foreach(Plugin pl in pluginList.Plugins)
				plugins.Add(pl);
		}
		public void AddAllFromType(Type type)
		{
			
			// Only direct subclasses qualify, matched by full name, so a class deriving from
			// another FarNetPlugin subclass is skipped.
			if(type.BaseType!=null && type.BaseType.FullName==PluginClassName)
			{
				object instance=null;
				try
				{
					instance=Activator.CreateInstance(type);
				}
				catch(Exception ex)
				{
					// A constructor failure shows a message box and adds nothing for that type.
					Interaction.MsgBox(ex.Message,MsgBoxStyle.OkOnly,"Loading FarNetPlugins error");
					return;
				}
				string plugname=((FarNetPlugin)instance).Name;
				plugins.Add(new Plugin(plugname,instance));
			}
		}
		
		public int Count
		{
			get{return Plugins.Count;}
		}

		public Exception LastError
		{
			get{return err;}
		}

		public ArrayList Errors
		{
			get{return errors;}
		}
		public void InitAll(object p_Far)
		{
			// LastError is reset on each call, while Errors keeps accumulating across calls.
			err=null;
			foreach(Plugin pl in Plugins)
			{
				try
				{
					((FarNetPlugin)pl.Instance).Far=p_Far;
				}
				catch(Exception ex)
				{
					err=ex;
					errors.Add(ex);
				}
			}
			// unload, if Far is null
			if(p_Far==null)
				Plugins.Clear();
		}


		public class PluginListEnumerator : IEnumerator
		{
			PluginList pluginList;
			public PluginListEnumerator(PluginList pluginList)
			{
				this.pluginList=pluginList;
			}

			// Enumerator

			private int currentItem=-1;

			public void Reset(){ currentItem=-1; }

			/// <summary>
			/// Returns false once the index reaches Count, so Current is read only after a true
			/// result.
			/// </summary>
			public bool MoveNext()
			{
				currentItem++;
				if(currentItem==pluginList.plugins.Count)
					return false;
				else
					return true;
			}
			public object Current
			{
				get{ return pluginList.plugins[currentItem];}
			}


		}

	}
}
