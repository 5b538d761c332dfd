/*
 * Provides a button-and-label item owned by a CascadeGroup, whose recent-file flag decides column
 * order and sizing. For recent files with large images the button height follows its width through
 * ImageRation on every resize; otherwise fixed sizes are set once, and UseSmallImages switches a
 * built item to the fixed layout. Clicks are re-raised as ClickEvent.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace PrivoLor
{
  /// <summary>
  /// Interaction logic for TextButton.xaml
  /// </summary>
  public partial class TextButton : GUserControl
  {
    public event EventHandler ClickEvent;
    /// <summary>
    /// Must be set before IsRecentFile and the column properties are read, since they dereference
    /// it.
    /// </summary>
    public CascadeGroup ParentItem;

    public Button ButtonItem
    {
      get
      {
        return Button;
      }
    set
      {
         Button= value;
      }
    }
    
    public Button LabelItem
    {
      get
      {
        return Label;
      }
    set
      {
      Label= value;
      }
    }
    
    public bool IsRecentFile
    {
      get
      {
        return ParentItem.IsRecentlyOpen;
      }
    }
    
    /// <summary>
    /// Recent files put the button in column 0 and the label in 1; other items swap them.
    /// </summary>
    public int ButtonColumn
    {
      get
      {
        return IsRecentFile ? 0 : 1;
      }
    }
    
    public int LabelColumn
    {
      get
      {
        return IsRecentFile ? 1 : 0;
      }
    }

    /// <summary>
    /// Width-to-height ratio for ComputeHeight; a width of about 155.3 gives a height of about 100.
    /// </summary>
    public static double ImageRation { get => 1.553191489361702; }

    public TextButton(CascadeGroup parent)
    {

      InitializeComponent();

      DataContext = this;
      // Assigned before IsRecentFile is read just below, which would otherwise dereference null.
      ParentItem = parent;

      // Only large recent-file images keep tracking their width; every other case gets a fixed
      // width of 140 set once.
      if (IsRecentFile && !parent.UseSmallImages)
      {
        SizeChanged += new System.Windows.SizeChangedEventHandler(ComputeHeight);
      }
      else
      {
        ButtonItem.Width = 140; 
        if (IsRecentFile)
        {
          ButtonItem.Height = 90;
        }
        if (IsRecentFile && parent.UseSmallImages)
        {
          // Widens the first column to 170 so the 140-wide small image fits.
          Container.ColumnDefinitions[0].Width = new GridLength(170);
        }
      }
    }

    public void UseSmallImages()
    {
      // Removal works with a new delegate because delegates compare by target and method; removing
      // when not attached is a no-op.
      SizeChanged -= new System.Windows.SizeChangedEventHandler(ComputeHeight);
      ButtonItem.Width = 140;
      ButtonItem.Height = 90;
      if (IsRecentFile)
      {
        Container.ColumnDefinitions[0].Width = new GridLength(170);
      }
    }

    private void Button_Click(object sender, RoutedEventArgs e)
    {
      if (ClickEvent != null)
      {
        ClickEvent(this, e);
      }
    }

    private void ComputeHeight(object sender, RoutedEventArgs e)
    {
      // Uses ActualWidth, so the height settles after layout has measured the button.
      ButtonItem.Height = ButtonItem.ActualWidth / ImageRation;
    }
    
    public string OpenFileFolderStr
    {
      get {
        return  Translator.GetTranslation("Open File Folder"); 
      }
    }
  }
}
