// Stand-in for the VISA interop library's formatted I/O (Ivi.Visa.Interop): the real one cannot be had
// here. The switch stand-in's System.IO implements it. See README.md.
namespace Ivi.Visa.Interop;

public interface IFormattedIO488 { IMessage IO { get; } }
public interface IMessage { void WriteString(string data); }
