/*
 * Pairs a plugin's display name with its created instance; as a MarshalByRefObject, it is passed
 * across the domain boundary by reference.
 */
using System;

namespace Far.Net
{
	/// <summary>
	/// Summary description for Plugin.
	/// </summary>
	public class Plugin: MarshalByRefObject
	{
		public string Name
		{
			get{return name;}
		}
		public object Instance
		{
			get{return instance;}
		}

		string name;
		object instance=null;

		public Plugin(string name, object instance)
		{
			this.name=name;
			this.instance=instance;
		}
		// Held by the host across the domain boundary, so its remoting lease must never run out.
		public override object InitializeLifetimeService()
		{
			return null;
		}
		public override string ToString()
		{
			return name;
		}

	}
}
