// Namespaces the tool's files import without using anything from them.
namespace PSFramework { }
namespace FZapIICommonLibrary { }
