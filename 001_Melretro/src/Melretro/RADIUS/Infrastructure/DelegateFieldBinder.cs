using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace Melretro.RADIUS.Infrastructure
{
	internal class DelegateFieldBinder
	{
		internal static Module manifestModule;

		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static void BindDelegateFields(int typeRow)
		{
			// Adding 0x02000000 puts typeRow in the TypeDef table; the resolved type also serves
			// as the delegate type below.
			Type delegateHolder = manifestModule.ResolveType(0x02000000 + typeRow);
			foreach (FieldInfo field in delegateHolder.GetFields())
			{
				// Field row reused in MemberRef table: 0x04 plus 0x06 gives 0x0A.
				MethodInfo target = (MethodInfo)manifestModule.ResolveMethod(field.MetadataToken + 0x06000000);
				field.SetValue(null, (MulticastDelegate)Delegate.CreateDelegate(delegateHolder, target));
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public DelegateFieldBinder()
		{
			RuntimeBootstrap.Startup.Initialize();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static DelegateFieldBinder()
		{
			RuntimeBootstrap.Startup.Initialize();
			manifestModule = typeof(DelegateFieldBinder).Assembly.ManifestModule;
		}

		internal delegate void ObjectCallback(object o);
	}
}
