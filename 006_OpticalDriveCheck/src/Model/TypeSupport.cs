/*
 * Holds a fixed set of values grouped as Blu-ray, DVD and CD: six Blu-ray entries as WPF Image
 * controls, and sixteen DVD and six CD entries as strings. It has no logic beyond storing and
 * returning them. DiscInsertVM creates one instance and exposes it through TypeSupportData so a
 * view can bind to it.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace OpticalDriveCheck.Model {
  /// <summary>
  /// Does not implement change notification, so a binding reads each property when it is evaluated
  /// and does not see later assignments unless the binding is refreshed.
  /// </summary>
  class TypeSupport {
    /// <summary>
    /// The Blu-ray fields hold Image controls rather than image sources; a WPF element can have
    /// only one parent at a time, so each object can appear in only one place in a view.
    /// </summary>
    private Image bluray01;
    private Image bluray02;
    private Image bluray11;
    private Image bluray12;
    private Image bluray21;
    private Image bluray22;

    /// <summary>
    /// All string fields start as null until assigned, so bound text shows empty until a value is
    /// set.
    /// </summary>
    private String dvd01;
    private String dvd02;
    private String dvd11;
    private String dvd12;
    private String dvd21;
    private String dvd22;
    private String dvd31;
    private String dvd32;
    private String dvd41;
    private String dvd42;
    private String dvd51;
    private String dvd52;
    private String dvd61;
    private String dvd62;
    private String dvd71;
    private String dvd72;

    /// <summary>
    /// The CD group uses the same six-suffix naming as the Blu-ray group but stores strings like
    /// the DVD group.
    /// </summary>
    private String cd01;
    private String cd02;
    private String cd11;
    private String cd12;
    private String cd21;
    private String cd22;

    #region Properties
    /// <summary>
    /// Every property below passes straight through to its backing field with no validation; null
    /// is accepted and returned as is.
    /// </summary>
    public Image Bluray01 {
      get {
        return bluray01;
      }
      set {
        bluray01 = value;
      }
    }
    public Image Bluray02 {
      get {
        return bluray02;
      }
      set {
        bluray02 = value;
      }
    }
    public Image Bluray11 {
      get {
        return bluray11;
      }
      set {
        bluray11 = value;
      }
    }
    public Image Bluray12 {
      get {
        return bluray12;
      }
      set {
        bluray12 = value;
      }
    }
    public Image Bluray21 {
      get {
        return bluray21;
      }
      set {
        bluray21 = value;
      }
    }
    public Image Bluray22 {
      get {
        return bluray22;
      }
      set {
        bluray22 = value;
      }
    }

    public String Dvd01 {
      get {
        return dvd01;
      }
      set {
        dvd01 = value;
      }
    }
    public String Dvd02 {
      get {
        return dvd02;
      }
      set {
        dvd02 = value;
      }
    }
    public String Dvd11 {
      get {
        return dvd11;
      }
      set {
        dvd11 = value;
      }
    }
    public String Dvd12 {
      get {
        return dvd12;
      }
      set {
        dvd12 = value;
      }
    }
    public String Dvd21 {
      get {
        return dvd21;
      }
      set {
        dvd21 = value;
      }
    }
    public String Dvd22 {
      get {
        return dvd22;
      }
      set {
        dvd22 = value;
      }
    }
    public String Dvd31 {
      get {
        return dvd31;
      }
      set {
        dvd31 = value;
      }
    }
    public String Dvd32 {
      get {
        return dvd32;
      }
      set {
        dvd32 = value;
      }
    }
    public String Dvd41 {
      get {
        return dvd41;
      }
      set {
        dvd41 = value;
      }
    }
    public String Dvd42 {
      get {
        return dvd42;
      }
      set {
        dvd42 = value;
      }
    }
    public String Dvd51 {
      get {
        return dvd51;
      }
      set {
        dvd51 = value;
      }
    }
    public String Dvd52 {
      get {
        return dvd52;
      }
      set {
        dvd52 = value;
      }
    }
    public String Dvd61 {
      get {
        return dvd61;
      }
      set {
        dvd61 = value;
      }
    }
    public String Dvd62 {
      get {
        return dvd62;
      }
      set {
        dvd62 = value;
      }
    }
    public String Dvd71 {
      get {
        return dvd71;
      }
      set {
        dvd71 = value;
      }
    }
    public String Dvd72 {
      get {
        return dvd72;
      }
      set {
        dvd72 = value;
      }
    }

    public String Cd01 {
      get {
        return cd01;
      }
      set {
        cd01 = value;
      }
    }
    public String Cd02 {
      get {
        return cd02;
      }
      set {
        cd02 = value;
      }
    }
    public String Cd11 {
      get {
        return cd11;
      }
      set {
        cd11 = value;
      }
    }
    public String Cd12 {
      get {
        return cd12;
      }
      set {
        cd12 = value;
      }
    }
    public String Cd21 {
      get {
        return cd21;
      }
      set {
        cd21 = value;
      }
    }
    public String Cd22 {
      get {
        return cd22;
      }
      set {
        cd22 = value;
      }
    }
    #endregion

  }
}
