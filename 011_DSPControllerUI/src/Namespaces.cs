// Namespaces that the sources name only in using lines; nothing is taken from them.
namespace WPFQuasaRel { }
namespace IRIS { }
namespace IRISAudio { }
namespace Iris_NetLib.Iris_NetClient.Enum { }
