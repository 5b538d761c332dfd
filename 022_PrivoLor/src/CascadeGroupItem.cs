/*
 * Holds an image path and tag fixed at construction, plus label text that can be changed.
 * CreatePage finds an item by a reference-equal Tag to relabel a template button after a language
 * change.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace PrivoLor
{
    public sealed class CascadeGroupItem
    {
        public String ImagePath
        {
            get { return imagePath; }
        }
        public String Text
        {
            get { return text; }
            set { text = value; }
        }
        public Object Tag
        {
            get { return tag; }
        }

        private String imagePath = String.Empty;
        private String text = String.Empty;
        private Object tag = null;
        public CascadeGroupItem(String imagePath, String text,
            Object tag)
        {
            this.imagePath = imagePath;
            this.text = text;
            this.tag = tag;
        }
    }
}
