// Namespaces that the 023 sources name only in using lines and that 011/src/Namespaces.cs does not declare; nothing is taken from them.
namespace TGXRemoteAmps { }
namespace TGXDSPControllerNET { }
namespace MDANTE_Control { }
namespace DisplayWindow { }
