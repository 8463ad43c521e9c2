/*
 * Extends IExtendedLogger with writing the collected log to a file path.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.Contracts;

public interface IExtendedFileLogger : IExtendedLogger
{
    void WriteOut(string filePath);
}
