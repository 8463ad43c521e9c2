// Stand-in for the HandyControl package: only the members SiMon uses.
// 014 Models/DevOpsCache.cs and 010 import HandyControl.Tools.Extension but use nothing from it;
// this keeps the namespace in existence.
namespace HandyControl.Tools.Extension
{
    internal static class NamespaceAnchor
    {
    }
}
