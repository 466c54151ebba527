/*
 * Loads each DLL named on the command line into its own PluginConnector and prints what every
 * connector call returns, so a plugin can be tried without the real host. The calls run in the
 * order a host would make them: Load, the property calls, Import, a message, then the closing
 * message and Unload.
 */
using System;

namespace MeedioHost
{
	// The host's part: loads each plugin DLL named on the command line through a PluginConnector and makes its calls
	class MeedioHost
	{
		static void Main(String[] Args)
		{
			foreach (String FileName in Args)
			{
				// A new connector for each file, so no plugin loaded from an earlier file stays in
				// its fields.
				MeedioDotNet.PluginConnector Connector = new MeedioDotNet.PluginConnector();
				String ErrorText;
				Console.WriteLine(FileName);
				Console.WriteLine("Load: " + Connector.Load(FileName, out ErrorText) + " \"" + ErrorText + "\"");
				int Index = 0;
				// Counts property indices until the first false; with SamplePlugin this prints 0
				// and 1 as True and 2 as False.
				while (Connector.GetProperty(Index, null))
					Console.WriteLine("GetProperty " + Index++ + ": True");
				Console.WriteLine("GetProperty " + Index + ": False");
				Console.WriteLine("SetProperties: " + Connector.SetProperties(null, out ErrorText) + " \"" + ErrorText + "\"");
				// The spaces around the value show what the plugin does to it: SampleImport trims
				// it to "Blue", SamplePlugin gives "Color= BLUE ".
				String Value = " Blue ";
				Console.WriteLine("EditCustomProperty: " + Connector.EditCustomProperty(0, "Color", ref Value) + " \"" + Value + "\"");
				Console.WriteLine("Import: " + Connector.Import(null, null));
				Meedio.MeedioSystem MeedioSystem = new Meedio.MeedioSystem();
				Console.WriteLine("OnMessage Play: " + Connector.OnMessage(MeedioSystem.Object, new Meedio.MeedioMessage("Play")));
				// The reference count printed after the closing message shows whether the
				// connector released the system object.
				Console.WriteLine("OnMessage PluginClosing: " + Connector.OnMessage(MeedioSystem.Object, new Meedio.MeedioMessage("PluginClosing")) + ", system object's references: " + MeedioSystem.References);
				Connector.Unload();
			}
		}
	}
}
