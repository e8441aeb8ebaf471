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
         return List.Add(emp);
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
