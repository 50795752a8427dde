/*
 * Bit values for an ASN.1 identifier octet: CLASS_MASK isolates the top two class bits, and
 * CONSTRUCTED is a separate flag bit.
 */
namespace ELBEFEN.Dravimex.Coms.Asn1Processor
{
	static class Asn1TagClasses
	{
		public const byte CLASS_MASK		= 0xC0;
		public const byte UNIVERSAL			= 0x00;
		public const byte CONSTRUCTED		= 0x20;
		public const byte APPLICATION		= 0x40;
		public const byte CONTEXT_SPECIFIC	= 0x80;
		public const byte PRIVATE			= 0xC0;
	}
}
