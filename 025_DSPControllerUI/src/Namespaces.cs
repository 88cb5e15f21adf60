// Namespaces that the 025 sources name only in using lines and that the 011 and 001 Namespaces.cs do not declare; nothing is taken from them.
namespace Figaro { }
