// Stands in for Aladdin.HASP (Hasp, HaspFeature, HaspStatus) of the licence SDK. No licence key or
// licence manager can be had here, so Login always refuses with HaspNotFound and no session opens.
using System;

namespace Aladdin.HASP
{
    public enum HaspStatus
    {
        StatusOk = 0,
        HaspNotFound = 7
    }

    public struct HaspFeature
    {
        public HaspFeature(int feature)
        {
        }
    }

    public class Hasp : IDisposable
    {
        public Hasp(HaspFeature feature)
        {
        }

        public HaspStatus Login(string vendorCode, string scope)
        {
            return HaspStatus.HaspNotFound;
        }

        public void Dispose()
        {
        }
    }
}
