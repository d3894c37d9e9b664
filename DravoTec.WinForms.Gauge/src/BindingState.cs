/*
 * Holds the binding state of a gauge element's property, either a data source with a data member
 * or an expression, fixed at construction, and provides an adapter that reports no bindings.
 */
namespace DravoTec.WinForms.Gauge {

  using System;

  /// <summary>
  /// The binding state of a bindable gauge element's property.
  /// </summary>
  internal sealed class BindingState {

    private readonly object m_dataSource;
    private readonly string m_dataMember;
    private readonly string m_expression;

    public BindingState(object dataSource, string dataMember)
      : this(dataSource, dataMember, null) {
    }

    public BindingState(string expression)
      : this(null, null, expression) {
    }

    /// <summary>
    /// The two shorter constructors delegate here, leaving the fields of the other binding form
    /// null.
    /// </summary>
    public BindingState(object dataSource, string dataMember, string expression) {
      m_dataSource = dataSource;
      m_dataMember = dataMember;
      m_expression = expression;
    }

    public object DataSource {
      get {
        return m_dataSource;
      }
    }

    public string DataMember {
      get {
        return m_dataMember;
      }
    }

    public string Expression {
      get {
        return m_expression;
      }
    }

    /// <summary>
    /// Null when there is neither a usable source binding (missing source, or a member that is null
    /// or only whitespace) nor an expression. A source with member "  " and expression "" counts as
    /// null, but an expression " " is not trimmed and makes the state non-null.
    /// </summary>
    public bool IsNull() {
      return (DataSource == null || DataMember == null || DataMember.Trim() == string.Empty) && (Expression == null || Expression == string.Empty);
    }
  }

  /// <summary>
  /// Reading works, giving an empty array and the empty property provider, while every add or
  /// remove call throws NotSupportedException.
  /// </summary>
  internal class EmptyPlatformBindingAdapter : IPlatformBindingAdapter {
#pragma warning disable IDE1006
    public static EmptyPlatformBindingAdapter Empty = new EmptyPlatformBindingAdapter();
#pragma warning restore IDE1006

    private EmptyPlatformBindingAdapter() {
    }

    IPlatformBinding[] IPlatformBindingAdapter.GetAllBindings() {
      return new IPlatformBinding[0];
    }

    void IPlatformBindingAdapter.RemoveBinding(IPlatformBinding binding) {
      throw new NotSupportedException("RemoveBinding is not supported.");
    }

    void IPlatformBindingAdapter.AddBinding(BindablePropertyDescriptor property, object dataSource, string dataMember) {
      throw new NotSupportedException("AddBinding is not supported.");
    }

    void IPlatformBindingAdapter.AddBindingExpression(BindablePropertyDescriptor property, string expression) {
      throw new NotSupportedException("AddBinding is not supported.");
    }

    IBindablePropertyProvider IPlatformBindingAdapter.BindablePropertyProvider {
      get {
        return EmptyBindablePropertyProvider.Empty;
      }
    }
  }
}
