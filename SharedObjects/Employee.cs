/*
 * Holds one serializable employee record as public fields, set either one by one or all at once
 * through the four-argument constructor.
 */
namespace SharedObjects
{

   using System;

   /// <summary>
   /// An employee object
   /// </summary>
   [Serializable()]	
   public class Employee
   {
      public int EmployeeID;
      public int Department;
      public string LastName;
      public string FirstName;

      /// <summary>
      /// Leaves the numbers at zero and the names null.
      /// </summary>
      public Employee() {}

      public Employee(int employeeID, int department, string lastName, string firstName)
      {
         EmployeeID = employeeID;
         Department = department;
         LastName = lastName;
         FirstName = firstName;
      }
   }
}
