// Stand-in for the Java VM that hosts the bridge: a JNIEnv whose function table serves the three
// string calls the bridge makes (GetStringLength at 164, GetStringChars at 165, ReleaseStringChars
// at 166), and jstrings made from .NET strings. Every other slot of the table is empty.
using System;
using System.Runtime.InteropServices;

public static class JvmStandIn
{
	// jni.h's JNINativeInterface_ holds 229 functions after its four reserved slots
	const int TableSize = 233;

	[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
	delegate int GetStringLength(IntPtr env, IntPtr jstr);

	[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
	delegate IntPtr GetStringChars(IntPtr env, IntPtr jstr, IntPtr isCopy);

	[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
	delegate void ReleaseStringChars(IntPtr env, IntPtr jstr, IntPtr chars);

	// Kept referenced for as long as the process lives, since the table points at them
	static readonly GetStringLength getStringLength = GetLength;
	static readonly GetStringChars getStringChars = GetChars;
	static readonly ReleaseStringChars releaseStringChars = ReleaseChars;

	// A JNIEnv: one pointer, to the function table
	public static IntPtr NewEnv()
	{
		IntPtr table = Marshal.AllocHGlobal(TableSize * IntPtr.Size);
		for (int i = 0; i < TableSize; i++)
			Marshal.WriteIntPtr(table, i * IntPtr.Size, IntPtr.Zero);
		Marshal.WriteIntPtr(table, 164 * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(getStringLength));
		Marshal.WriteIntPtr(table, 165 * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(getStringChars));
		Marshal.WriteIntPtr(table, 166 * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(releaseStringChars));
		IntPtr env = Marshal.AllocHGlobal(IntPtr.Size);
		Marshal.WriteIntPtr(env, table);
		return env;
	}

	// A jstring: a reference to the .NET string
	public static IntPtr NewString(string text)
	{
		return GCHandle.ToIntPtr(GCHandle.Alloc(text));
	}

	// The string's length in UTF-16 units
	static int GetLength(IntPtr env, IntPtr jstr)
	{
		return ((string)GCHandle.FromIntPtr(jstr).Target).Length;
	}

	// A zero-terminated UTF-16 copy of the string
	static IntPtr GetChars(IntPtr env, IntPtr jstr, IntPtr isCopy)
	{
		if (isCopy != IntPtr.Zero)
			Marshal.WriteByte(isCopy, 1);
		return Marshal.StringToHGlobalUni((string)GCHandle.FromIntPtr(jstr).Target);
	}

	static void ReleaseChars(IntPtr env, IntPtr jstr, IntPtr chars)
	{
		Marshal.FreeHGlobal(chars);
	}
}
