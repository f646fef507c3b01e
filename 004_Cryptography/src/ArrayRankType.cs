using System;
using System.Text;

internal sealed class ArrayRankType : TypeName
{
  #region Constructors


  /// <summary>
  /// Constructs a new instance for the given array rank.
  /// </summary>
  /// <param name="context">Type context.</param>
  /// <param name="rank">Array rank.</param>
  public ArrayRankType(TypeContext context, int rank) : base(context)
  {
    this.rank = rank;
  }


  #endregion //Constructors
  #region Properties


  /// <summary>
  /// Array rank.
  /// </summary>
  public int Rank
  {
    get
    {
      return rank;
    }
  }


  public override ElementKind Kind
  {
    get
    {
      return ElementKind.Array;
    }
  }


  /// <summary>
  /// The name of the element type followed by the rank specifier.
  /// </summary>
  public override string Name
  {
    get
    {
      string result = base.Name + this.RankSpecifier;
      return result;
    }
  }


  /// <summary>
  /// The name with the rank specifier, a separator and the formatter's suffix.
  /// </summary>
  public override string DisplayName
  {
    get
    {
      string result = string.Concat(base.Name, this.RankSpecifier, StringLookup.GetString("", 62033), NameFormatter.Suffix);
      return result;
    }
  }


  private string RankSpecifier
  {
    get
    {
      StringBuilder builder = new StringBuilder();

      builder.Append(StringLookup.GetString("", 61941));

      for (int index = 0; index < rank; ++index)
      {
        if (index < rank - 1)
        {
          builder.Append(StringLookup.GetString("", 58706));
        }
      }

      builder.Append(StringLookup.GetString("", 62458));
      return builder.ToString();
    }
  }


  #endregion //Properties


  #region Fields


  int rank;


  #endregion //Fields
}
