using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace pelviRen
{
    // Starts a program on the interactive user's desktop from a service running as LocalSystem.
    // Windows only: it goes through the Win32 API.
    public static class ApplicationLoader
    {
        [StructLayout(LayoutKind.Sequential)]
        public struct PROCESS_INFORMATION
        {
            public IntPtr hProcess;
            public IntPtr hThread;
            public uint dwProcessId;
            public uint dwThreadId;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct SECURITY_ATTRIBUTES
        {
            public int Length;
            public IntPtr lpSecurityDescriptor;
            public bool bInheritHandle;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct STARTUPINFO
        {
            public int cb;
            public string lpReserved;
            public string lpDesktop;
            public string lpTitle;
            public uint dwX, dwY, dwXSize, dwYSize, dwXCountChars, dwYCountChars, dwFillAttribute, dwFlags;
            public short wShowWindow, cbReserved2;
            public IntPtr lpReserved2, hStdInput, hStdOutput, hStdError;
        }

        private const uint MAXIMUM_ALLOWED = 0x2000000;
        private const uint TOKEN_DUPLICATE = 0x0002;
        private const int CREATE_NEW_CONSOLE = 0x00000010;
        private const int NORMAL_PRIORITY_CLASS = 0x20;
        private const int SecurityIdentification = 1;
        private const int TokenPrimary = 1;

        [DllImport("kernel32.dll")]
        private static extern uint WTSGetActiveConsoleSessionId();

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern IntPtr OpenProcess(uint dwDesiredAccess, bool bInheritHandle, uint dwProcessId);

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool CloseHandle(IntPtr hSnapshot);

        [DllImport("advapi32.dll", SetLastError = true)]
        private static extern bool OpenProcessToken(IntPtr ProcessHandle, uint DesiredAccess, ref IntPtr TokenHandle);

        [DllImport("advapi32.dll", EntryPoint = "DuplicateTokenEx", SetLastError = true)]
        private static extern bool DuplicateTokenEx(IntPtr ExistingTokenHandle, uint dwDesiredAccess, ref SECURITY_ATTRIBUTES lpThreadAttributes,
            int TokenType, int ImpersonationLevel, ref IntPtr DuplicateTokenHandle);

        [DllImport("advapi32.dll", EntryPoint = "CreateProcessAsUser", SetLastError = true, CharSet = CharSet.Unicode)]
        private static extern bool CreateProcessAsUser(IntPtr hToken, string lpApplicationName, string lpCommandLine,
            ref SECURITY_ATTRIBUTES lpProcessAttributes, ref SECURITY_ATTRIBUTES lpThreadAttributes, bool bInheritHandle,
            int dwCreationFlags, IntPtr lpEnvironment, string lpCurrentDirectory, ref STARTUPINFO lpStartupInfo,
            out PROCESS_INFORMATION lpProcessInformation);

        // Takes the token of the active console session's winlogon process, which runs as LocalSystem on
        // the user's desktop, and starts the program with a copy of it.
        public static bool StartProcessAndBypassUAC(string applicationName, ref PROCESS_INFORMATION procInfo)
        {
            IntPtr hUserTokenDup = IntPtr.Zero, hPToken = IntPtr.Zero, hProcess = IntPtr.Zero;
            procInfo = new PROCESS_INFORMATION();

            uint dwSessionId = WTSGetActiveConsoleSessionId();
            uint winlogonPid = 0;
            foreach (Process p in Process.GetProcessesByName("winlogon"))
            {
                if ((uint)p.SessionId == dwSessionId)
                {
                    winlogonPid = (uint)p.Id;
                }
            }

            try
            {
                hProcess = OpenProcess(MAXIMUM_ALLOWED, false, winlogonPid);
                if (!OpenProcessToken(hProcess, TOKEN_DUPLICATE, ref hPToken))
                {
                    return false;
                }

                var sa = new SECURITY_ATTRIBUTES();
                sa.Length = Marshal.SizeOf(sa);
                if (!DuplicateTokenEx(hPToken, MAXIMUM_ALLOWED, ref sa, TokenPrimary, SecurityIdentification, ref hUserTokenDup))
                {
                    return false;
                }

                var si = new STARTUPINFO();
                si.cb = Marshal.SizeOf(si);
                si.lpDesktop = @"winsta0\default";
                return CreateProcessAsUser(hUserTokenDup, null, applicationName, ref sa, ref sa, false,
                    NORMAL_PRIORITY_CLASS | CREATE_NEW_CONSOLE, IntPtr.Zero, null, ref si, out procInfo);
            }
            finally
            {
                if (hProcess != IntPtr.Zero) CloseHandle(hProcess);
                if (hPToken != IntPtr.Zero) CloseHandle(hPToken);
                if (hUserTokenDup != IntPtr.Zero) CloseHandle(hUserTokenDup);
            }
        }
    }
}
