/*
 * Loads a plugin assembly by reflection, creates the first class in it that implements
 * IMeedioPlugin or IMLImportPlugin, and passes every host call on to that object. Load sets
 * IsImport and one of the two plugin fields, and each other method picks its target from them.
 * Before a successful Load no plugin is reached: GetProperty, Import and OnMessage give fixed
 * answers, and SetProperties and EditCustomProperty report true. On the closing message OnMessage
 * also drops the runtime's hold on the host's system object.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;

namespace MeedioDotNet
{
	/// <summary>
	/// The Guid gives the class a fixed COM class identity, and ComSourceInterfaces names the three
	/// interfaces as its COM event sources.
	/// </summary>
	[ComSourceInterfaces(typeof(Meedio.IMeedioPluginConnector), typeof(Meedio.IMeedioPlugin), typeof(Meedio.IMLImportPlugin))]
	[GuidAttribute("86BD92BD-13C9-4AC2-9FDA-2EE73CAE7FD2")]
	public class PluginConnector : Meedio.IMeedioPluginConnector, Meedio.IMeedioPlugin, Meedio.IMLImportPlugin
	{
		// True if this is an import plugin, false if this is a regular plugin
		bool IsImport = false;
		
		// NULL, or the plugin object instance that implements IMeedioPlugin
		Meedio.IMeedioPlugin ThePlugin = null;
		
		// NULL, or the import plugin object instance that implements IMLImportPlugin
		Meedio.IMLImportPlugin TheImportPlugin = null;
		
		/// <summary>
		/// Only a regular plugin gets messages; for an import plugin, or before a successful Load,
		/// the answer is true and nothing is called, even with a null system object.
		/// </summary>
		public bool OnMessage(Meedio.IMeedioSystem MeedioSystem, Meedio.IMeedioMessage Message)
		{
			if (IsImport || ThePlugin == null)
				// Should not be getting any messages for import plugins, or if we failed to load the plugin properly
				return true;
			
			// The plugin's answer is returned unchanged; the release below does not affect it.
			bool Result = ThePlugin.OnMessage(MeedioSystem, Message);
			
			// The release comes after the plugin has handled the closing message, so the plugin
			// can still use the system object in that call. ReleaseComObject returns the wrapper's
			// remaining count, so the loop ends when that count reaches zero.
			if (Message.IsPluginClosing())
			{
				// If we don't do this, the plugin DLL cannot be unloaded and deleted
				while (Marshal.ReleaseComObject(MeedioSystem) > 0)
					;
			}
			
			return Result;
		}
		
		/// <summary>
		/// With no plugin loaded every index gives false, which ends a host's property loop at
		/// index 0.
		/// </summary>
		public bool GetProperty(int Index, Meedio.IMeedioPluginProperty Prop)
		{
			if (!IsImport && ThePlugin != null)
				return ThePlugin.GetProperty(Index, Prop);
			else
				return IsImport && TheImportPlugin != null && TheImportPlugin.GetProperty(Index, Prop);
		}
		
		public bool SetProperties(Meedio.IMeedioItem Properties, out String ErrorText)
		{
			// The out value must be set on every path; it stays empty when no plugin is called.
			ErrorText = "";
			if (!IsImport && ThePlugin != null)
				return ThePlugin.SetProperties(Properties, out ErrorText);
			else
				return !IsImport || TheImportPlugin == null || TheImportPlugin.SetProperties(Properties, out ErrorText);
		}
		
		public bool EditCustomProperty(int Window, String PropertyName, ref String Value)
		{
			// Value is passed by ref, so the plugin's rewrite reaches the caller; with no plugin
			// Value is left as given.
			if (!IsImport && ThePlugin != null)
				return ThePlugin.EditCustomProperty(Window, PropertyName, ref Value);
			else
				return !IsImport || TheImportPlugin == null || TheImportPlugin.EditCustomProperty(Window, PropertyName, ref Value);
		}
		
		public bool Import(Meedio.IMLSection Section, Meedio.IMLImportProgress Progress)
		{
			// A regular plugin has no import, so this is false for it.
			return IsImport && TheImportPlugin != null && TheImportPlugin.Import(Section, Progress);
		}
		
		public void Unload()
		{
		}
		
		/// <summary>
		/// Types are checked in the order GetTypes returns them, and the first class that
		/// implements either interface decides the result. If that class has no parameterless
		/// constructor, Load fails at once without trying later classes. A class implementing both
		/// interfaces is taken as a regular plugin.
		/// </summary>
		public bool Load(String FileName, out String ErrorText)
		{
			ErrorText = "";

			Type[] Types;
			try
			{
				// A missing or unreadable file, or types that cannot be loaded, throw here and
				// give false with the exception's message.
				Types = Assembly.LoadFrom(FileName).GetTypes();
			}
			catch(Exception e)
			{
				ErrorText = "Failed to load assembly : " + e.Message;
				return false;
			}
			
			for (int i = 0; i < Types.Length; i++)
			{
				if (Types[i].IsClass)
				{
					// GetInterface matches by name, so the cast below fails if the class
					// implements a different interface of the same name.
					Type Interface = Types[i].GetInterface("IMeedioPlugin");
					if (Interface != null)
					{
						// We prefer to use IMeedioPlugin if the class supports it
						ConstructorInfo Constructor = Types[i].GetConstructor(new Type[0]);
						if (Constructor == null)
						{
							ErrorText = "Failed to find default constructor for class " + Types[i].FullName;
							return false;
						}
						
						try
						{
							// A throwing constructor or a failed cast leads to a second attempt;
							// if that also throws, its message is the one reported.
							ThePlugin = (Meedio.IMeedioPlugin)Constructor.Invoke(new object[0]);
							// IsImport is set together with the object so that every later call
							// goes to this plugin.
							IsImport = false;
							return true;
						}
						catch
						{
							try
							{
								ThePlugin = (Meedio.IMeedioPlugin)Constructor.Invoke(new object[0]);
								IsImport = false;
								return true;
							}
							catch (Exception e)
							{
								ErrorText = "Failed to invoke default constructor and cast object : " + e.Message;
								return false;
							}
						}
					}
					else
					{
						Interface = Types[i].GetInterface("IMLImportPlugin");
						if (Interface != null)
						{
							ConstructorInfo Constructor = Types[i].GetConstructor(new Type[0]);
							if (Constructor == null)
							{
								ErrorText = "Failed to find default constructor for class " + Types[i].FullName;
								return false;
							}
						
							try
							{
								TheImportPlugin = (Meedio.IMLImportPlugin)Constructor.Invoke(new object[0]);
								IsImport = true;
								return true;
							}
							catch
							{
								try
								{
									TheImportPlugin = (Meedio.IMLImportPlugin)Constructor.Invoke(new object[0]);
									IsImport = true;
									return true;
								}
								catch (Exception e)
								{
									ErrorText = "Failed to invoke default constructor and cast object : " + e.Message;
									return false;
								}
							}
						}
					}
				}
			}
			
			// Reached when no class implements either interface, including an assembly with no
			// classes; the same text is also used when an import plugin was being looked for.
			ErrorText = "Failed to find any classes that support IMeedioPlugin in the assembly";
			return false;
		}
	}
}
