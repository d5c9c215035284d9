/*
 * Tests that JStringToMgdString keeps non-ASCII text read through JvmStandIn's JNIEnv, and that a
 * native object pointer holds the plugin from set_handle until cleanup frees the handle.
 */
using System;
using System.Runtime.InteropServices;
using BasicSystemMonitor;
using Xunit;

public unsafe class ModuleTests
{
	[Fact]
	public void JStringToMgdStringKeepsNonAsciiText()
	{
		var env = (JNIEnv_*)JvmStandIn.NewEnv();
		var jstr = (_jstring*)JvmStandIn.NewString("héllo wörld ✓");

		Assert.Equal("héllo wörld ✓", Module.JStringToMgdString(env, jstr));
	}

	[Fact]
	public void NativeObjectPointerKeepsThePluginUntilCleanup()
	{
		var p = (NativeObjectPointer*)Module.@new((uint)sizeof(NativeObjectPointer));
		Module.init_native_object_pointer(p);
		Assert.Null(Module.get_handle((Handle*)p));

		var plugin = new InLibraryIntermediary();
		Module.set_handle((Handle*)p, plugin);
		Assert.Same(plugin, Module.get_handle((Handle*)p));

		// Rebuilt before cleanup, because cleanup zeroes the slot; afterwards its null Target
		// shows the handle was freed.
		var handle = GCHandle.FromIntPtr(new IntPtr(p->handle.handle));
		Module.cleanup_native_object_pointer(p, 0);
		Assert.Equal(0, p->handle.handle);
		Assert.Null(handle.Target);

		// Both init and cleanup hand back the pointer they were given.
		Assert.True(Module.cleanup_native_object_pointer(Module.init_native_object_pointer(p), 1) == p);
	}
}
