/*
 * A value holder: get or set the value, test for null or set it to null, or assign it from an
 * object.
 */
namespace ELBEFEN.Dravimex.Coms.ObjectModel
{
	public interface IDataField
	{
		object Value { get; set; }
        bool IsNull { get; }
        void SetNull();
        void SetValueFromObject(object value);
	}
}
