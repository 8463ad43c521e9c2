/*
 * Only the BasicUltra and Basic DevOpsType values count as basic; every other value yields false.
 */
namespace SiMon_Common.Enums
{
    public static class DevOpsTypeExtensions
    {
        public static bool IsBasicDevOps(this DevOpsType devOpsType)
        {
            return devOpsType switch
            {
                DevOpsType.BasicUltra => true,
                DevOpsType.Basic      => true,
                _                     => false
            };
        }
    }
}
