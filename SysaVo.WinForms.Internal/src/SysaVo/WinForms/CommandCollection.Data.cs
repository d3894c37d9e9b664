/*
 * Keeps a resource set, memory stream and binary reader behind get and set methods; being a
 * struct, a setter called on a copy leaves the original unchanged.
 */
using System.Resources;
using System.IO;
namespace SysaVo.WinForms {
internal struct ResourceStreamState {
  private ResourceSet rs;
  private MemoryStream ms;
  private BinaryReader br;
  internal ResourceSet GetResourceSet() {
    return this.rs;
  }
  internal void SetResourceSet(ResourceSet value) {
    this.rs=value;
  }
  internal MemoryStream GetMemoryStream() {
    return this.ms;
  }
  internal void SetMemoryStream(MemoryStream value) {
    this.ms=value;
  }
  internal BinaryReader GetReader() {
    return this.br;
  }
  internal void SetReader(BinaryReader value) {
    this.br=value;
  }
}
}
