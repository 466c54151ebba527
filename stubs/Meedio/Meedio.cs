// Stand-in for the host program's type library (namespace Meedio), which can't be had here:
// only the members that PluginConnector calls, and the two host objects that it is handed.
using System;
using System.Runtime.InteropServices;

namespace Meedio
{
	public interface IMeedioPluginConnector
	{
		bool Load(String FileName, out String ErrorText);
		void Unload();
	}

	public interface IMeedioPlugin
	{
		bool OnMessage(IMeedioSystem MeedioSystem, IMeedioMessage Message);
		bool GetProperty(int Index, IMeedioPluginProperty Prop);
		bool SetProperties(IMeedioItem Properties, out String ErrorText);
		bool EditCustomProperty(int Window, String PropertyName, ref String Value);
	}

	public interface IMLImportPlugin
	{
		bool GetProperty(int Index, IMeedioPluginProperty Prop);
		bool SetProperties(IMeedioItem Properties, out String ErrorText);
		bool EditCustomProperty(int Window, String PropertyName, ref String Value);
		bool Import(IMLSection Section, IMLImportProgress Progress);
	}

	public interface IMeedioMessage
	{
		bool IsPluginClosing();
	}

	[ComImport, Guid("2DDDA525-AB99-4CE2-87E3-ACD3AAA2B3CA")]
	public interface IMeedioSystem
	{
	}

	public interface IMeedioPluginProperty
	{
	}

	public interface IMeedioItem
	{
	}

	public interface IMLSection
	{
	}

	public interface IMLImportProgress
	{
	}

	// A message from the host, known by its name
	public class MeedioMessage : IMeedioMessage
	{
		public readonly String Name;

		public MeedioMessage(String Name)
		{
			this.Name = Name;
		}

		public bool IsPluginClosing()
		{
			return Name == "PluginClosing";
		}
	}

	// The host's system object: a minimal COM object (IUnknown alone) in unmanaged memory,
	// a pointer to its method table followed by its reference count
	public class MeedioSystem
	{
		delegate int QueryInterfaceCall(IntPtr This, ref Guid Iid, out IntPtr Result);
		delegate int CountCall(IntPtr This);

		static readonly QueryInterfaceCall QueryInterface = delegate(IntPtr This, ref Guid Iid, out IntPtr Result)
		{
			Result = This;
			AddRef(This);
			return 0;
		};
		static readonly CountCall AddRef = This => Count(This, 1);
		static readonly CountCall Release = This => Count(This, -1);
		static readonly IntPtr Table = MakeTable();

		readonly IntPtr Unknown = Marshal.AllocHGlobal(2 * IntPtr.Size);
		public readonly IMeedioSystem Object;

		public MeedioSystem()
		{
			Marshal.WriteIntPtr(Unknown, Table);
			Marshal.WriteInt32(Unknown, IntPtr.Size, 0);
			Object = (IMeedioSystem)Marshal.GetObjectForIUnknown(Unknown);
		}

		public int References
		{
			get { return Marshal.ReadInt32(Unknown, IntPtr.Size); }
		}

		static int Count(IntPtr This, int Change)
		{
			int References = Marshal.ReadInt32(This, IntPtr.Size) + Change;
			Marshal.WriteInt32(This, IntPtr.Size, References);
			return References;
		}

		static IntPtr MakeTable()
		{
			IntPtr Methods = Marshal.AllocHGlobal(3 * IntPtr.Size);
			Marshal.WriteIntPtr(Methods, 0, Marshal.GetFunctionPointerForDelegate(QueryInterface));
			Marshal.WriteIntPtr(Methods, IntPtr.Size, Marshal.GetFunctionPointerForDelegate(AddRef));
			Marshal.WriteIntPtr(Methods, 2 * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(Release));
			return Methods;
		}
	}
}
