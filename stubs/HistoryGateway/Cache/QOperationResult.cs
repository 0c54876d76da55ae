// Stands in for: the operation-result model of the maker's historical-data client library (not in the repository,
// not on NuGet): a value or the error text of a failed request.
namespace HistoryGateway.Client.Models.Cache;

public class QOperationResult<T>
{
    public bool IsSuccess { get; }

    public T Value { get; }

    public string ErrorText { get; }

    private QOperationResult(bool isSuccess, T value, string errorText)
    {
        this.IsSuccess = isSuccess;
        this.Value = value;
        this.ErrorText = errorText;
    }

    public static QOperationResult<T> Success(T value) => new(true, value, null);

    public static QOperationResult<T> Fail(string errorText) => new(false, default, errorText);
}
