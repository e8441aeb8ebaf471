using System;
using System.Collections;

namespace SharedObjects
{
   /// <summary>
   /// This class contains the result of the search (a collection of Employee objects)
   /// </summary>
   [Serializable()]	
   public class EmployeeSearchResults : CollectionBase
   {
      public EmployeeSearchResults()
      {
      }

      public int Add(Employee emp)
      {
         List.Add(emp);
         // Returns 0 for every add rather than the new item's index, so callers cannot use it to
         // locate the item.
         return 0;
      }

      public void Remove(Employee emp)
      {
         // Removes the first matching element; nothing happens if it is absent.
         List.Remove(emp);
      }

      public Employee this[int index]
      {
         get { return (Employee)List[index]; }
      }
   }
}
