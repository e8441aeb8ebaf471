/*
 * Carries serializable search criteria: a department number plus last and first names.
 */
using System;

namespace SharedObjects
{
   [Serializable]	
   public class EmployeeSearchRequest
   {
      public int Department;
      public string LastName;
      public string FirstName;
   }
}
