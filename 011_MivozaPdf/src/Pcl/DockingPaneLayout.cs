/*
 * Declares an attribute holding three flags and a text value, each with a default and exposed
 * through a plain property; nothing here acts on them.
 */
namespace Mivoza.Pdf.Pcl
{
  using System;

  /// <summary>
  /// Several instances may sit on one target, derived classes do not inherit them, and assemblies,
  /// types, members and parameters can carry it.
  /// </summary>
  [AttributeUsage(AttributeTargets.Assembly | AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Enum | AttributeTargets.Method | AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Event | AttributeTargets.Interface | AttributeTargets.Parameter | AttributeTargets.Delegate, AllowMultiple = true, Inherited = false)]
  public class DockingPaneLayout : Attribute
  {
    /// <summary>
    /// Unset properties keep these defaults: every flag true, text "default".
    /// </summary>
    private bool _applyToMembers = true;
    private bool _exclude = true;
    private string _feature = "default";
    private bool _strip = true;

    public DockingPaneLayout()
    {
    }

    public bool Exclude
    {
      get
      {
        return this._exclude;
      }
      set
      {
        this._exclude = value;
      }
    }

    public string Feature
    {
      get
      {
        return this._feature;
      }
      set
      {
        this._feature = value;
      }
    }

    public bool ApplyToMembers
    {
      get
      {
        return this._applyToMembers;
      }
      set
      {
        this._applyToMembers = value;
      }
    }

    public bool StripAfterObfuscation
    {
      get
      {
        return this._strip;
      }
      set
      {
        this._strip = value;
      }
    }
  }
}
