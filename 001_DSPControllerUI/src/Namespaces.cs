// Namespaces that the 001 sources name only in using lines and that 011/src/Namespaces.cs does not declare; nothing is taken from them.
namespace CustomUIControls { }
namespace IRISToolkit { }
