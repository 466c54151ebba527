/*
 * xUnit tests that load the sample DLLs from the test output folder through a PluginConnector.
 * They check that each call returns the plugin's own answer and error text, and that Load reports
 * each kind of failure. NoDefaultConstructor gives this test assembly a plugin class that cannot
 * be created, so loading the assembly itself takes the constructor failure path.
 */
using System;
using System.IO;
using Xunit;

namespace MeedioDotNet.Tests
{
	// The test assembly's only plugin class, which Load can't create
	public class NoDefaultConstructor : Meedio.IMeedioPlugin
	{
		/// <summary>
		/// The only constructor takes an argument, so Load's search for a parameterless one finds
		/// none.
		/// </summary>
		public NoDefaultConstructor(int Unused) { }
		public bool OnMessage(Meedio.IMeedioSystem MeedioSystem, Meedio.IMeedioMessage Message) { return false; }
		public bool GetProperty(int Index, Meedio.IMeedioPluginProperty Prop) { return false; }
		public bool SetProperties(Meedio.IMeedioItem Properties, out String ErrorText) { ErrorText = ""; return false; }
		public bool EditCustomProperty(int Window, String PropertyName, ref String Value) { return false; }
	}

	public class PluginConnectorTests
	{
		// Loads a DLL from the test folder, as the host does, and gives Load's result and error text
		static String Load(PluginConnector Connector, String FileName)
		{
			String ErrorText;
			// The result reads as "True: " when Load succeeds with empty error text.
			return Connector.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName), out ErrorText) + ": " + ErrorText;
		}

		[Fact]
		public void PassesCallsToAPlugin()
		{
			PluginConnector Connector = new PluginConnector();
			Assert.Equal("True: ", Load(Connector, "SamplePlugin.dll"));
			Assert.True(Connector.GetProperty(1, null));
			Assert.False(Connector.GetProperty(2, null));
			String ErrorText;
			// A null item makes SamplePlugin refuse, which shows that its error text passes
			// through the connector.
			Assert.False(Connector.SetProperties(null, out ErrorText));
			Assert.Equal("No properties given", ErrorText);
			String Value = "blue";
			Assert.True(Connector.EditCustomProperty(0, "Color", ref Value));
			// "Color" + "=" + "blue".ToUpper() gives "Color=BLUE".
			Assert.Equal("Color=BLUE", Value);
			Assert.False(Connector.Import(null, null));
			Meedio.MeedioSystem MeedioSystem = new Meedio.MeedioSystem();
			Assert.True(Connector.OnMessage(MeedioSystem.Object, new Meedio.MeedioMessage("Play")));
			// After a message that is not the closing one, the wrapper still holds the system
			// object.
			Assert.NotEqual(0, MeedioSystem.References);
			Assert.False(Connector.OnMessage(MeedioSystem.Object, new Meedio.MeedioMessage("PluginClosing")));
			// SamplePlugin answers false to the closing message, and the connector has released
			// every reference by then.
			Assert.Equal(0, MeedioSystem.References);
		}

		[Fact]
		public void PassesCallsToAnImportPlugin()
		{
			PluginConnector Connector = new PluginConnector();
			Assert.Equal("True: ", Load(Connector, "SampleImport.dll"));
			Assert.True(Connector.GetProperty(0, null));
			Assert.False(Connector.GetProperty(1, null));
			String Value = "  ";
			// "  " trims to "", so the plugin refuses and the trimmed value reaches the caller.
			Assert.False(Connector.EditCustomProperty(0, "Folder", ref Value));
			Assert.Equal("", Value);
			Assert.True(Connector.Import(null, null));
			// Only the first import succeeds; the count is now 2, which the SetProperties error
			// text below reports.
			Assert.False(Connector.Import(null, null));
			String ErrorText;
			Assert.False(Connector.SetProperties(null, out ErrorText));
			Assert.Equal("Properties are fixed after 2 import(s)", ErrorText);
			// An import plugin gets no messages, so the connector answers true even with a null
			// system object.
			Assert.True(Connector.OnMessage(null, new Meedio.MeedioMessage("PluginClosing")));
		}

		[Fact]
		public void LoadReportsWhatFailed()
		{
			// The exception message depends on the runtime, so only its start is checked.
			Assert.StartsWith("False: Failed to load assembly : ", Load(new PluginConnector(), "Missing.dll"));
			// Meedio.dll declares the interfaces, but none of its classes implements either plugin
			// interface.
			Assert.Equal("False: Failed to find any classes that support IMeedioPlugin in the assembly", Load(new PluginConnector(), "Meedio.dll"));
			Assert.Equal("False: Failed to find default constructor for class MeedioDotNet.Tests.NoDefaultConstructor", Load(new PluginConnector(), "MeedioDotNet.Tests.dll"));
		}
	}
}
