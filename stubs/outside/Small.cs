// Stand-ins for small outside libraries of b4p that the program only constructs or calls once:
// the registry, the input box, the system clock, the device's hardware class.
namespace Registry
{
	public class Registry
	{
		public const int rtCurrentUser = 1;
		public int Root;

		public void RootKey(int key) { Root = key; }
	}
}

namespace ControlsExDevice { public class InputBox { } }

namespace SysTime { public class SysTime { } }

namespace System
{
	public class Hardware
	{
		public void GCCollect() { GC.Collect(); }
	}
}
