/*
 * Adds a substring test to string that takes a comparison mode; a null source yields false.
 */
using System;

namespace VelbeMex.ViewModel
{
  public static class StringExtensions
  {
    public static bool Contains( this string source, string toCheck, StringComparison comp ) => source?.IndexOf( toCheck, comp ) >= 0;
  }
}
