// Stand-in for the interop types of the COM server's type library (MSDNCOMServerLib), which can't be
// had here. There is no COM, so MyCOMServerClass is a plain class that does the server's work.
using System.Runtime.InteropServices;

namespace MSDNCOMServerLib
{
    [ComImport, Guid("5A1C7C8E-2B4F-4D3A-9E61-0C7F2D9B8A41"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IReversePInvoke
    {
        void ManagedMethod(ref int nVal);
    }

    public struct MyTestStruct
    {
        public string sName;
    }

    public class MyCOMServerClass
    {
        public void MyCOMServerMethod(ref string sArg1, ref MyTestStruct testStruct)
        {
            sArg1 = "Changed by the server: " + sArg1;
            testStruct.sName = "Changed by the server: " + testStruct.sName;
        }
    }
}
