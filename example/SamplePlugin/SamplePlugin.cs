using System;

namespace SamplePlugin
{
	// A plugin for the example host: two properties, and answers taken from what it is handed
	public class SamplePlugin : Meedio.IMeedioPlugin
	{
		public bool OnMessage(Meedio.IMeedioSystem MeedioSystem, Meedio.IMeedioMessage Message)
		{
			return !Message.IsPluginClosing();
		}

		public bool GetProperty(int Index, Meedio.IMeedioPluginProperty Prop)
		{
			return Index < 2;
		}

		public bool SetProperties(Meedio.IMeedioItem Properties, out String ErrorText)
		{
			ErrorText = Properties == null ? "No properties given" : "";
			return Properties != null;
		}

		public bool EditCustomProperty(int Window, String PropertyName, ref String Value)
		{
			Value = PropertyName + "=" + Value.ToUpper();
			return PropertyName != "";
		}
	}
}
