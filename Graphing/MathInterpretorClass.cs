/*
 * Evaluates an arithmetic expression string such as "2+3*4" or "Max(2,3*4)+1" to a double.
 * InterpretEquation strips spaces, convertInFixToPostFix runs a shunting-yard pass that produces a
 * postfix token list, and processPostFix evaluates that list on a stack of strings. Numbers and
 * whole function-call texts travel as tokens; calculateValue parses a number or, for a call,
 * evaluates each argument through the same convert-then-evaluate path and invokes the matching
 * System.Math method by reflection. Exceptions raised in that chain are caught in
 * InterpretEquation and reported as false with a value of 0.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Reflection;

namespace Graphing
{
    public static class MathInterpretorClass
    {
        //---------------------------------------------
        public static bool InterpretEquation( string equation , out double value )
        {
            bool     wellFormed      = true;
            try
            {
                // Spaces must go because the tokenizer treats every character other than a letter,
                // digit or parenthesis as an operator.
                equation = equation.Replace( " " , "" );
                // For "2+3*4" the postfix list is 2 3 4 * + and evaluating it gives 14.
                value    = processPostFix( convertInFixToPostFix( equation ) );
            }
            catch( Exception ex )
            {
                // An empty string or an unknown function name, for example, ends up here with
                // value 0 and a false result.
                value       = 0.0;
                wellFormed  = false;
            }

            return wellFormed;
        } // InterpretEquation
        //---------------------------------------------
        private static double processPostFix( List< string > postFix )
        {
            // The evaluation stack; each entry is number text, call text or an intermediate result
            // turned back into text, and each is resolved by calculateValue when used.
            List< string > work    = new List< string >();
            string         number2;
            string         number1;

            foreach( string val in postFix )
                if( isOperator( val[ 0 ] ) )
                {
                    // The right operand is on top and is popped first, so 8 2 / gives 8/2 = 4, not
                    // 0.25.
                    number2 = work.Last();
                    work.RemoveAt( work.Count - 1 );
                    number1 = work.Last();
                    work.RemoveAt( work.Count - 1 );

                    if( "+" == val )
                        work.Add( ( calculateValue( number1 ) + calculateValue( number2 ) ).ToString() );
                    else if( "-" == val )
                        work.Add( ( calculateValue( number1 ) - calculateValue( number2 ) ).ToString() );
                    else if( "*" == val )
                        work.Add( ( calculateValue( number1 ) * calculateValue( number2 ) ).ToString() );
                    else if( "/" == val )
                        work.Add( ( calculateValue( number1 ) / calculateValue( number2 ) ).ToString() );
                }
                else
                    work.Add( val );

            // An empty postfix list makes work[0] throw.
            return calculateValue( work[ 0 ] );
        } // processPostFix
        //---------------------------------------------
        private static double calculateValue( string value )
        {
            double        rValue = 0.0;
            string        functionName;
            int           i;
            int           pCount;
            string        argsString;
            List< string > sArgs = new List< string >();
            List< double > dArgs = new List< double >();

            // Number tokens and intermediate results parse here; anything else, e.g. "Max(2,3*4)",
            // is taken as a call.
            if( double.TryParse( value , out rValue ) == false ) // If not a simple double, it is a function.
            {
                rValue        = 0.0;
                functionName  = "";
                i             = 0;
                while( ( i < value.Count() ) && ( Char.IsLetterOrDigit( value[ i ] ) == true ) )
                {
                    functionName += value[ i ];
                    i            +=  1;
                } // while

                argsString  = "";
                pCount      =  1;
                // Skips the opening parenthesis counted by pCount = 1; the scan ends at the
                // matching ')', which is not copied.
                i           += 1;
                while( pCount != 0 )
                {
                    if( '(' == value[ i ] )
                        pCount += 1;
                    else if( ')' == value[ i ] )
                        pCount -= 1;
                    else if( 1 == pCount )
                        if( ',' == value[ i ] )
                        {
                            // A comma at depth 1 ends an argument; commas inside nested calls, as
                            // in Max(Pow(2,3),5), stay in the argument text.
                            sArgs.Add( argsString );
                            argsString = "";
                            i          += 1;
                            continue;
                        } // if

                    if( pCount != 0 )
                        argsString += value[ i ];

                    i      += 1;
                } // while
                sArgs.Add( argsString );

                // Each argument is a full expression evaluated recursively, so "3*4" becomes 12.
                foreach( string arg in sArgs )
                    dArgs.Add( processPostFix( convertInFixToPostFix( arg ) ) );


                Type       type  = typeof( System.Math );

                MethodInfo m   = null;
                try
                {
                    // GetMethod by name alone throws when System.Math has overloads, as it does
                    // for Abs or Max; the fallback then picks the overload taking one double per
                    // argument.
                    m = type.GetMethod( functionName );
                }
                catch( Exception ex )
                {
                    // For Max with two arguments this asks for Max(double,double), giving
                    // Math.Max(2,12) = 12.
                    m = type.GetMethod( functionName , Enumerable.Repeat( typeof( double ) , dArgs.Count ).ToArray() );
                }
                object[]   o   = new object[ dArgs.Count ];
                dArgs.ToArray().CopyTo( o , 0 );

                // Lookup is case-sensitive: "sqrt" leaves m null, Invoke throws, and
                // InterpretEquation reports false.
                rValue         = (double) m.Invoke( type , o );
            }

            return rValue;
        } // calculateValue
        //---------------------------------------------
        private static List< string > convertInFixToPostFix( string inFix )
        {
            List< string > postFix     = new List< string >();
            List< char >   operatorStack = new List< char >();
            char operTmp;

            // The operand helpers leave i on the token's last character so the loop's i++ lands on
            // the next one.
            for( int i = 0 ; i < inFix.Count() ; i++ )
                if( Char.IsLetterOrDigit( inFix[ i ] ) == true )
                    postFix.Add( processOperand( inFix , ref i ) );
                else if( '(' == inFix[ i ] )
                {
                    // '(' ranks 0 in takesPrecedence, so no operator pops it; only the matching
                    // ')' does.
                    operatorStack.Add( inFix[ i ] );
                }
                else if( ')' == inFix[ i ] )
                {
                    // Emits operators until the matching '(' and drops it; "(2+3)*4" yields 2 3 +
                    // 4 *.
                    operTmp = operatorStack.Last();
                    operatorStack.RemoveAt( operatorStack.Count - 1 );
                    while( ( '(' != operTmp ) )
                    {
                        postFix.Add( operTmp.ToString() );
                        operTmp = operatorStack.Last();
                        operatorStack.RemoveAt( operatorStack.Count - 1 );
                    } // while
                }
                else
                {
                    // Pops operators of equal or higher rank first, so "8-3-2" becomes 8 3 - 2 - =
                    // 3, not 7.
                    if( ( operatorStack.Count > 0 ) && takesPrecedence( operatorStack.Last() , inFix[ i ] ) == true )
                    {
                        while( ( operatorStack.Count > 0 ) && ( takesPrecedence( operatorStack.Last() , inFix[ i ] ) == true ) )
                        {
                            operTmp = operatorStack.Last();
                            operatorStack.RemoveAt( operatorStack.Count - 1 );
                            postFix.Add( operTmp.ToString() );
                        } // while
                        operatorStack.Add( inFix[ i ] );
                    }
                    else
                        operatorStack.Add( inFix[ i ] );
                } // if-else

            // Leftovers leave in stack order, so in "2+3*4" the * is emitted before +.
            while( operatorStack.Count > 0 )
            {
                operTmp = operatorStack.Last();
                operatorStack.RemoveAt( operatorStack.Count - 1 );
                postFix.Add( operTmp.ToString() );
            } // while

            return postFix;
        } // convertInFixToPostFix
        //---------------------------------------------
        private static bool isOperator( char ch )
        {
            bool isOperatorVal = false;

            if( ( ch == '+' ) || ( ch == '-' ) || ( ch == '*' ) || ( ch == '/' ) )
                isOperatorVal = true;

            return isOperatorVal;
        } // isOperator
        //---------------------------------------------
        private static bool takesPrecedence( char operator1 , char operator2 )
        {
            string oCompare    = "(" + "+-" + "*/";
            int[]  preComp     = { 0 , 1 , 1 , 2 , 2 };

            // Ranks come from positions in oCompare; >= makes equal ranks pop, giving
            // left-to-right grouping, and a character outside oCompare gives IndexOf -1 and the
            // array access throws.
            return preComp[ oCompare.IndexOf( operator1 ) ] >= preComp[ oCompare.IndexOf( operator2 ) ];
        } // takesPrecedence
        //---------------------------------------------
        private static string processNumber( string equation , ref int index )
        {
            string returnNumber = "";

            while( ( index < equation.Count() ) && ( ( Char.IsDigit( equation[ index ] ) == true ) || ( '.' == equation[ index ] ) ) )
            {
                returnNumber += equation[ index ];
                index        += 1;
            } // while
            // Steps back onto the last digit; "12.5+1" from index 0 returns "12.5" with index 3.
            index -= 1;

            return returnNumber;
        } // processNumber
        //---------------------------------------------
        private static string processOperand( string equation , ref int index )
        {
            string returnOperation = "";

            // Callers reach here only on a letter or digit, so a non-digit start means a function
            // name.
            if( Char.IsDigit( equation[ index ] ) == true )
                returnOperation = processNumber( equation , ref index );
            else
                returnOperation = processMathFunction( equation , ref index );

            return returnOperation;
        } // processOperand
        //---------------------------------------------
        private static string processMathFunction( string equation , ref int index )
        {
            string returnMathFunction = "";

            while( ( index < equation.Count() ) && ( Char.IsLetterOrDigit( equation[ index ] ) == true ) )
            {
                returnMathFunction += equation[ index ];
                index              += 1;
            } // while

            // The call text, nested parentheses included, becomes one token, so operators inside
            // its arguments wait for calculateValue.
            if( '(' == equation[ index ] )
            {
                returnMathFunction += equation[ index ];
                index              += 1;

                int parenthesisCount = 1;
                while( parenthesisCount != 0 )
                {
                    if( '(' == equation[ index ] )
                        parenthesisCount += 1;
                    else if( ')' == equation[ index ] )
                        parenthesisCount -= 1;

                    returnMathFunction += equation[ index ];
                    index              += 1;
                } // while
            } // if
            // Same step-back as processNumber, so the outer loop resumes just after the call.
            index -= 1;

            return returnMathFunction;
        } // processMathFunction
        //---------------------------------------------
    }
}
