using System;

namespace Ixdalin.Omneo.Helpers.Bootp
{
    // The enum as 014's Bootp/BootpServer.cs declares it; that file's BootpServer repeats 032's and stays out.
    public enum BootpRequestState : Int32
    {
        Handled,
        Discarded
    }
}
