// Plays the Java host's part: loads the plug-in through the bridge, as the host's JNI glue does.
// Usage: MonitorHost [exclusion list] [alarm limit]
using System;
using System.Diagnostics;
using System.Threading;
using BasicSystemMonitor;
using Microsoft.Win32;

unsafe class Program
{
	// The host's log, which also notes when a scan's text is ready
	class HostLog : ConsoleTraceListener
	{
		public readonly ManualResetEvent Scanned = new ManualResetEvent(false);

		public override void WriteLine(string message)
		{
			base.WriteLine(message);
			if (message.Contains("'DISKUSAGESTATISTICSTEXTCHANGE'"))
				Scanned.Set();
		}
	}

	static int Main(string[] args)
	{
		// The host's installer creates the plug-in's settings key
		Registry.CurrentUser.CreateSubKey(@"Software\Branovel").Close();

		var log = new HostLog();
		Trace.Listeners.Add(log);

		var env = (JNIEnv_*)JvmStandIn.NewEnv();
		var p = (NativeObjectPointer*)Module.@new((uint)sizeof(NativeObjectPointer));
		Module.init_native_object_pointer(p);
		Module.set_handle((Handle*)p, new InLibraryIntermediary());
		InLibraryIntermediary plugin = Module.get_handle((Handle*)p);
		plugin.Startup();

		if (args.Length > 0)
			plugin.SetExcludeList(Module.JStringToMgdString(env, (_jstring*)JvmStandIn.NewString(args[0])));
		if (args.Length > 1)
			plugin.SetAlarmLimit(int.Parse(args[1]));

		if (!log.Scanned.WaitOne(TimeSpan.FromSeconds(30)))
			Console.WriteLine("No scan came within 30 seconds.");
		Console.WriteLine(plugin.GetDiskUsageText());
		var graph = plugin.GetDiskUsageGraph();
		Console.WriteLine("Graph: " + graph.Width + " x " + graph.Height);

		plugin.Shutdown();
		Module.cleanup_native_object_pointer(p, 1);
		return 0;
	}
}
