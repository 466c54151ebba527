using System;

namespace SampleImport
{
	// An import plugin for the example host: one property, and one import, after which its properties are fixed
	public class SampleImport : Meedio.IMLImportPlugin
	{
		int Imports = 0;

		public bool GetProperty(int Index, Meedio.IMeedioPluginProperty Prop)
		{
			return Index == 0;
		}

		public bool SetProperties(Meedio.IMeedioItem Properties, out String ErrorText)
		{
			ErrorText = Imports > 0 ? "Properties are fixed after " + Imports + " import(s)" : "";
			return Imports == 0;
		}

		public bool EditCustomProperty(int Window, String PropertyName, ref String Value)
		{
			Value = Value.Trim();
			return Value != "";
		}

		public bool Import(Meedio.IMLSection Section, Meedio.IMLImportProgress Progress)
		{
			Imports++;
			return Imports == 1;
		}
	}
}
