using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;
using BasicSystemMonitor;

partial class Module
{
	// MSVCRT imports
	[DllImport(@"msvcrt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "wcslen",
		CharSet = CharSet.Ansi, ExactSpelling = false, PreserveSig = true)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe uint wcslen(ushort* str);
	
	[DllImport(@"msvcrt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "memcpy",
		CharSet = CharSet.Ansi, ExactSpelling = false, PreserveSig = true)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void * memcpy(void* dest, void* src, uint count);
	
	[DllImport(@"msvcrt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "??" + "2" + "@" + "Y" + "A" + "P" + "AX" + "I" + "@" + "Z",
		CharSet = CharSet.Ansi, ExactSpelling = false, PreserveSig = true)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void* @new(UInt32 size);
	
	[DllImport(@"msvcrt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "??" + "3" + "@" + "Y" + "A" + "X" + "P" + "AX" + "@" + "Z",
		CharSet = CharSet.Ansi, ExactSpelling = false, PreserveSig = true)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe void delete(void* block);
	
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	public static extern unsafe int bj(void* p0, UInt32 p1, void* p2);

	// Other utilities
	public static unsafe string JStringToMgdString(JNIEnv_* env, _jstring* jstr)
	{
		ushort* jchars = GetStringChars(env, jstr, null);
		
		// The JNI buffer need not end in a zero character, so the length comes from the env. The
		// string is copied out before jchars is handed to ReleaseStringChars, and jchars is not
		// touched after that.
		string mstr = new string((char*)jchars, 0, GetStringLength(env, jstr));

		ReleaseStringChars(env, jstr, jchars);

		return mstr;
	}
	
	// Primary entry point
	public static unsafe int DllMain(void *hModule, UInt32 ul_reason_for_call, void *lpReserved)
	{
		// Deliberately do nothing
		return 1;
	}

	// native_object_pointer
	public static unsafe NativeObjectPointer* init_native_object_pointer(NativeObjectPointer* t)
	{
		// The handle slot sits at offset zero of the object, so it can be treated as a Handle.
		init_handle((Handle*)t);
		return t;
	}
	
	public static unsafe void* cleanup_native_object_pointer(NativeObjectPointer* t, UInt32 flags)
	{
		// The handle is freed before the object's memory. Bit 0 of flags decides whether t itself
		// is deleted as well.
		cleanup_native_object_pointer(t);
		
		if ((flags & 0x1) > 0)
		{
			Module.delete(t);
		}
		
		return t;
	}
	
	public static unsafe void cleanup_native_object_pointer(NativeObjectPointer* t)
	{
		cleanup_handle((Handle*)t);
	}

	// handle
	public static unsafe Handle* init_handle(Handle* t)
	{
		*(int*)t = GCHandle.ToIntPtr(GCHandle.Alloc(null)).ToInt32();
		return t;
	}
	
	public static unsafe void cleanup_handle(Handle* t)
	{
		// The handle is kept as a 32-bit int in the first four bytes. init_handle must have run
		// first. Afterwards the slot holds 0 and must not be read again.
		GCHandle h = GCHandle.FromIntPtr(new IntPtr(*(int*)t));
		h.Free();
		*(int*)t = 0;
	}
	
	public static unsafe Handle* set_handle(Handle* t, InLibraryIntermediary ilic)
	{
		GCHandle h = GCHandle.FromIntPtr(new IntPtr(*(int*)t));
		// Only the target changes, so the stored value stays the same. Until this runs, get_handle
		// returns null.
		h.Target = ilic;
		return t;
	}
	
	public static unsafe InLibraryIntermediary get_handle(Handle* t)
	{
		GCHandle h = GCHandle.FromIntPtr(new IntPtr(*(int*)t));
		return (InLibraryIntermediary)h.Target;
	}
}
