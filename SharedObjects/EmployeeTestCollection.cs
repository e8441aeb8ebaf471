/*
 * Holds a serializable, typed list of Employee objects that fills itself with eight fixed sample
 * records when it is constructed, with adding, removing and indexing passed to the base class's
 * inner list.
 */
using System;
using System.Collections;

namespace SharedObjects
{
   [Serializable()]	
   public class EmployeeTestCollection : CollectionBase
   {
      public int Add(Employee emp)
      {
         // Returns the index where the item landed, which is the end of the list.
         return List.Add(emp);
      }

      public void Remove(Employee emp)
      {
         List.Remove(emp);
      }

      public Employee this[int index]
      {
         get { return (Employee)List[index]; }
      }
      /// <summary>
      /// Builds the test collection
      /// </summary>      
      public EmployeeTestCollection()
      {
         // Three departments and three last names repeat across these entries.
         Add(new Employee(6541695,654,"Jones","Indiana"));
         Add(new Employee(8465465,322,"Smith","Bubba"));
         Add(new Employee(9578451,654,"Anderson","Loni"));
         Add(new Employee(9378451,654,"Anderson","Gillian"));
         Add(new Employee(2145987,322,"Jefferson","George"));
         Add(new Employee(8945785,128,"Jefferson","Thomas"));
         Add(new Employee(4852145,128,"Washington","George"));
         Add(new Employee(1125412,322,"Jones","Brandon"));
      }  // EmployeeTestCollection() constructor
   } // EmployeeTestCollection
} // SharedObjects
