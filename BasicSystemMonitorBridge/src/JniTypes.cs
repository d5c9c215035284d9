using System.Runtime.InteropServices;

// jni.h's environment: one field, the pointer to the JNI function table.
[StructLayout(LayoutKind.Sequential)]
public unsafe struct JNIEnv_
{
	public void** functions;
}

// jni.h's jstring target: opaque, only ever handled through a pointer.
public struct _jstring
{
}

// The handle slot: a GCHandle kept as a 32-bit int at offset 0.
[StructLayout(LayoutKind.Sequential)]
public struct Handle
{
	public int handle;
}

// The native object that keeps the plugin: its handle slot sits at offset 0.
[StructLayout(LayoutKind.Sequential)]
public struct NativeObjectPointer
{
	public Handle handle;
}

public partial class Module
{
	// Indexes of GetStringLength, GetStringChars and ReleaseStringChars in the JNI function table
	const int GetStringLengthIndex = 164;
	const int GetStringCharsIndex = 165;
	const int ReleaseStringCharsIndex = 166;

	// jni.h's GetStringLength
	public static unsafe int GetStringLength(JNIEnv_* env, _jstring* jstr)
	{
		var getStringLength = (delegate* unmanaged[Cdecl]<JNIEnv_*, _jstring*, int>)env->functions[GetStringLengthIndex];
		return getStringLength(env, jstr);
	}

	// jni.h's GetStringChars
	public static unsafe ushort* GetStringChars(JNIEnv_* env, _jstring* jstr, byte* isCopy)
	{
		var getStringChars = (delegate* unmanaged[Cdecl]<JNIEnv_*, _jstring*, byte*, ushort*>)env->functions[GetStringCharsIndex];
		return getStringChars(env, jstr, isCopy);
	}

	// jni.h's ReleaseStringChars
	public static unsafe void ReleaseStringChars(JNIEnv_* env, _jstring* jstr, ushort* chars)
	{
		var releaseStringChars = (delegate* unmanaged[Cdecl]<JNIEnv_*, _jstring*, ushort*, void>)env->functions[ReleaseStringCharsIndex];
		releaseStringChars(env, jstr, chars);
	}
}
