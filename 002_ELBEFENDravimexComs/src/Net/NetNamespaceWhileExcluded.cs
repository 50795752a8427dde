// Only while Net is left out of the build (see the exclude group in ELBEFEN.Dravimex.Coms.csproj):
// Transmission/StreamTransmissionStream.cs imports this namespace. Delete this file when Net comes back.
namespace ELBEFEN.Dravimex.Coms.Net
{
}
