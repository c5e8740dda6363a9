using System;
using System.Reflection;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using NLog;

namespace Zenbetra.Outlook.Objects
{
  /// <summary>
  /// Shared base for the mail wrappers: a logger, a disposed flag and reflection helpers for
  /// reading properties and property attributes.
  /// </summary>
  public abstract class BaseItem : IDisposable
  {
    protected const string COM_OBJECT_NAME = "__ComObject";
    /// <summary>
    /// Mail compares this with Thread.CurrentThread.ManagedThreadId to decide whether it is running
    /// on the main thread.
    /// </summary>
    protected const int MAIN_THREAD_ID = 1;

    private bool _isDisposed;

    protected BaseItem(ILogger logger)
    {
      Logger = logger;
    }

    protected ILogger Logger { get; }

    /// <summary>
    /// Only marks the instance disposed, which makes GetAttribute throw afterwards.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      _isDisposed = true;
    }

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    ///   Obtains the value of the property behind the passed object.  Useful when working with COM objects from Primary Interop Assemblies
    ///   that may only be registered at runtime as opposed to at design time.
    /// </summary>
    /// <typeparam name="T">The type of value being accessed.</typeparam>
    /// <param name="obj">The object whose property is being accessed.  May be a COM object, in which case we use late binding to invoke it.</param>
    /// <param name="propertyName">The name of the property being accessed.</param>
    /// <returns>The value of the property with the given name attached to the passed object.</returns>
    protected static T GetPropertyValue<T>(object obj, string propertyName)
    {
      if (obj == null)
      {
        throw new ArgumentNullException(nameof(obj));
      }

      if (propertyName == null)
      {
        throw new ArgumentNullException(nameof(propertyName));
      }

      if (string.IsNullOrWhiteSpace(propertyName))
      {
        throw new ArgumentException($@"Parameter must be a valid property name.", nameof(propertyName));
      }

      var objectType = obj.GetType();
      var value = default(T);

      // COM objects without runtime type information report this type name, and reflection finds
      // none of their properties, so late binding is used instead.
      if (objectType.Name.Equals(COM_OBJECT_NAME))
      {
        value = (T) Versioned.CallByName(obj, propertyName, CallType.Get);
      }
      else
      {
        var property = objectType.GetProperty(propertyName);

        // A missing property on a non-COM object yields default(T) rather than an exception.
        if (property != null)
        {
          value = (T) property.GetValue(obj, null);
        }
      }

      return value;
    }

    protected T GetAttribute<T>(string propertyName) where T : Attribute
    {
      if (_isDisposed)
      {
        throw new ObjectDisposedException(GetType().FullName);
      }

      if (propertyName == null)
      {
        throw new ArgumentNullException(nameof(propertyName));
      }

      if (string.IsNullOrWhiteSpace(propertyName))
      {
        throw new ArgumentException($@"Parameter must be a valid property name.", nameof(propertyName));
      }

      // Looks on the runtime type, so attributes on derived-class properties are found; returns
      // null when the property has no attribute of type T.
      var property = GetType().GetProperty(propertyName);

      if (property == null)
      {
        throw new InvalidOperationException($@"Could not find a property with name {propertyName} on the object with type {GetType()}.");
      }

      return (T) Attribute.GetCustomAttribute(property, typeof(T));
    }
  }
}
